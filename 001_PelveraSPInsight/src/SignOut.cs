/*
 * Holds whether the sign-out control is shown. It starts collapsed and raises PropertyChanged on
 * every set, even when the value is unchanged.
 */
using Pelvera.SPInsight.Core;
using System.Windows;

namespace Pelvera.SPInsight
{
   public class SignOut : ViewModelBase
    {
       private Visibility signOutVisibility = Visibility.Collapsed;
       public Visibility SignOutVisibility
       {
           get
           {
               return signOutVisibility;
           }
           set
           {
               signOutVisibility = value;
               this.OnPropertyChanged("SignOutVisibility");
           }
       }
    }
}
