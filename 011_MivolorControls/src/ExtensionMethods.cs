/*
 * Provides Refresh, which forces pending WPF render work for an element to run by synchronously
 * dispatching an empty delegate at Render priority.
 */
using System;
using System.Windows;
using System.Windows.Threading;

namespace Mivolor.Controls
{
    public static class ExtensionMethods
    {
        private static Action EmptyDelegate = delegate() { };

        public static void Refresh(this UIElement uiElement)
        {
            uiElement.Dispatcher.Invoke(DispatcherPriority.Render, EmptyDelegate);
        }
    }

}
