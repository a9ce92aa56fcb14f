/*
 * Defines a user custom action entity: its location, scope, registration, rights, script source,
 * sequence and URL are all strings, and each action refers to a list.
 */
using System;
using System.Collections.Generic;

using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class UserCustomAction
    {
        /// <summary>
        /// The key is the int uniqueId; the string Id is kept only as data and may repeat.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }
        public String Group { get; set; }
        public String Id { get; set; }
        public String ImageUrl { get; set; }
        public String Location { get; set; }
        public String Name { get; set; }
        public String RegistrationId { get; set; }
        public String RegistrationType { get; set; }
        public String Rights { get; set; }
        public String Scope { get; set; }
        public String ScriptSrc { get; set; }
        /// <summary>
        /// A string, so ordering by it is textual: "10" sorts before "9".
        /// </summary>
        public String Sequence { get; set; }
        public String Title { get; set; }
        public String Url { get; set; }
        public String VersionOfUserCustomAction { get; set; }
        /// <summary>
        /// List here is a non-generic type named List, not the generic collection, since it takes
        /// no type argument.
        /// </summary>
        public virtual List List { get; set; }
    }
}
