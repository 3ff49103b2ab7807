/*
 * Defines two attached ImageSource properties, NormalImage and MouseOverImage, that any
 * DependencyObject can carry, each read and written through a static Get and Set pair named to
 * match its registration for XAML use. Both default to null, so their getters return null until a
 * value is set.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace PriteTia.Styles
{
    public class TransparentImageButtonProperties
    {
        /// <summary>
        /// UIPropertyMetadata(null) makes null the default, which passes the type check because
        /// ImageSource is a reference type.
        /// </summary>
        public static readonly DependencyProperty NormalImageProperty =
            DependencyProperty.RegisterAttached("NormalImage", typeof(ImageSource), typeof(TransparentImageButtonProperties),
            new UIPropertyMetadata(null));

        #region GetNormalImage
        public static ImageSource GetNormalImage(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(NormalImageProperty);
        }
        #endregion

        #region SetNormalImage
        public static void SetNormalImage(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(NormalImageProperty, value);
        }
        #endregion

        /// <summary>
        /// Registered independently of NormalImage, so setting one leaves the other at null.
        /// </summary>
        public static readonly DependencyProperty MouseOverImageProperty =
        DependencyProperty.RegisterAttached("MouseOverImage", typeof(ImageSource), typeof(TransparentImageButtonProperties),
        new UIPropertyMetadata(null));

        #region Get MouseOverImage
        public static ImageSource GetMouseOverImage(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(MouseOverImageProperty);
        }
        #endregion

        #region Set MouseOverImage
        public static void SetMouseOverImage(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(MouseOverImageProperty, value);
        }
        #endregion
    }
}
