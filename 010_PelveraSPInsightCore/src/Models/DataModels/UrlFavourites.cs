/*
 * Stores one saved favourite URL under an integer primary key.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class UrlFavourites
    {
        [Key]
        public int uniqueId { get; set; }
        public string FavouritesUrl { get; set; }
    }
}
