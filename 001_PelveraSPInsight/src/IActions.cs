/*
 * Disposable contract whose CloseTab closes a WPF TabItem, with a flag that says whether to
 * prompt.
 */
using System;
using System.Windows.Controls;

namespace Pelvera.SPInsight
{
    public interface IActions : IDisposable
    {
        void CloseTab(TabItem tab,bool promptRequired);
    }
}
