/*
 * Declares three attached properties that let any DependencyObject carry a progress bar caption
 * and two caption brushes. Each static Get/Set pair only forwards to GetValue and SetValue on the
 * object passed in. Values therefore live per object, and unset ones fall back to the metadata
 * defaults: empty text, black for one brush and white for the other.
 */
using System;
using System.Windows;
using System.Windows.Media;


namespace PriteTia.Styles
{

    public class ProgressBarDictionaryProperties
    {


        #region ProgressBarText

        /// <summary>
        /// The default is string.Empty rather than null. An explicit SetProgressBarText(obj, null)
        /// still stores null, and the getter returns it as is.
        /// </summary>
        public static readonly DependencyProperty ProgressBarTextProperty =
            DependencyProperty.RegisterAttached("ProgressBarText", typeof(string),
            typeof(ProgressBarDictionaryProperties),
            new UIPropertyMetadata(string.Empty));

        public static string GetProgressBarText(DependencyObject obj)
        {
            return (string)obj.GetValue(ProgressBarTextProperty);
        }

        /// <summary>
        /// String and string are the same type, so this setter matches the getter's return type.
        /// </summary>
        public static void SetProgressBarText(DependencyObject obj, String value)
        {
            obj.SetValue(ProgressBarTextProperty, value);
        }

        #endregion

        #region ProgressBarTextForeground

        /// <summary>
        /// Brushes.Black is a frozen predefined brush shared by every object that leaves this
        /// unset.
        /// </summary>
        public static readonly DependencyProperty ProgressBarTextForegroundProperty =
            DependencyProperty.RegisterAttached("ProgressBarTextForeground", typeof(Brush),
            typeof(ProgressBarDictionaryProperties),
            new UIPropertyMetadata(Brushes.Black));

        public static Brush GetProgressBarTextForeground(DependencyObject obj)
        {

            return (Brush)obj.GetValue(ProgressBarTextForegroundProperty);
        }

        public static void SetProgressBarTextForeground(DependencyObject obj, Brush value)
        {
            obj.SetValue(ProgressBarTextForegroundProperty, value);
        }


        #endregion

        #region ProgressBarTextIndicatorForeground

        /// <summary>
        /// The White default is independent of ProgressBarTextForeground, so setting one brush
        /// leaves the other at its own default.
        /// </summary>
        public static readonly DependencyProperty ProgressBarTextIndicatorForegroundProperty =
            DependencyProperty.RegisterAttached("ProgressBarTextIndicatorForeground", typeof(Brush),
            typeof(ProgressBarDictionaryProperties),
            new UIPropertyMetadata(Brushes.White));

        public static Brush GetProgressBarTextIndicatorForeground(DependencyObject obj)
        {

            return (Brush)obj.GetValue(ProgressBarTextIndicatorForegroundProperty);
        }

        public static void SetProgressBarTextIndicatorForeground(DependencyObject obj, Brush value)
        {
            obj.SetValue(ProgressBarTextIndicatorForegroundProperty, value);
        }


        #endregion

    }
}
