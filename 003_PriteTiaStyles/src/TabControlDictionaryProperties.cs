/*
 * Lets any DependencyObject carry a corner radius, several brushes and a font size for tab headers
 * as attached properties. Each property follows one pattern: a static readonly DependencyProperty
 * registered with a default through UIPropertyMetadata, plus a static Get and Set pair whose names
 * match the registered name so XAML can set it with the owner-qualified attribute syntax. The
 * gradient defaults are built in private static fields that must be initialized before the
 * registrations that read them.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace PriteTia.Styles
{
    public class TabControlDictionaryProperties
    {
        #region TabControlCornerRadius
        /// <summary>
        /// The default must already be a CornerRadius, because registration checks it against the
        /// property type; CornerRadius(0) gives square corners on all four sides.
        /// </summary>
        public static readonly DependencyProperty TabControlCornerRadiusProperty =
            DependencyProperty.RegisterAttached("TabControlCornerRadius", typeof(CornerRadius), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(new CornerRadius(0)));

        /// <summary>
        /// GetValue returns the effective value as object, or the registered default when nothing
        /// is set; the cast holds because SetValue rejects values that are not CornerRadius, and a
        /// null obj throws NullReferenceException here.
        /// </summary>
        public static CornerRadius GetTabControlCornerRadius(DependencyObject obj)
        {
            return (CornerRadius)obj.GetValue(TabControlCornerRadiusProperty);
        }

        public static void SetTabControlCornerRadius(DependencyObject obj, CornerRadius value)
        {
            obj.SetValue(TabControlCornerRadiusProperty, value);
        }
        #endregion

        #region BorderBrush
        /// <summary>
        /// Registered under the short name BorderBrush on this owner type, so XAML writes it with
        /// the class prefix and it stays separate from Control.BorderBrush; the default is the
        /// shared SteelBlue instance from Brushes.
        /// </summary>
        public static readonly DependencyProperty BorderBrushProperty =
            DependencyProperty.RegisterAttached("BorderBrush", typeof(Brush), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(Brushes.SteelBlue));

        public static Brush GetBorderBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(BorderBrushProperty);
        }

        public static void SetBorderBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(BorderBrushProperty, value);
        }
        #endregion

        #region HoverBrush
        /// <summary>
        /// Same pattern as BorderBrush, with SlateGray as the default; every element without its
        /// own value returns that one Brushes instance.
        /// </summary>
        public static readonly DependencyProperty HoverBrushProperty =
            DependencyProperty.RegisterAttached("HoverBrush", typeof(Brush), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(Brushes.SlateGray));

        public static Brush GetHoverBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(HoverBrushProperty);
        }

        public static void SetHoverBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(HoverBrushProperty, value);
        }
        #endregion

        #region TabItemHeaderBackgroundBrush
        /// <summary>
        /// Seven-stop default header gradient; StartPoint (0,1) and EndPoint (0,0) run it from the
        /// bottom edge (offset 0) to the top edge (offset 1) in the default relative-to-bounds
        /// coordinates, so the stop at 0.2 sits one fifth of the way up; FromArgb takes alpha
        /// first.
        /// </summary>
        private static LinearGradientBrush _defaultTabItemHeaderBackgroundBrush =
            new LinearGradientBrush(new GradientStopCollection
            {
                new GradientStop(Color.FromArgb(253, 150, 186, 223), 0),
                new GradientStop(Color.FromArgb(252, 163, 181, 255), 0.1),
                new GradientStop(Colors.WhiteSmoke, 0.2),
                new GradientStop(Color.FromArgb(252, 164, 192, 239), 0.3),
                new GradientStop(Color.FromArgb(253, 151, 178, 223), 0.6),
                new GradientStop(Color.FromArgb(254, 117, 163, 207), 0.8),
                new GradientStop(Color.FromArgb(254, 118, 154, 207), 1)
            },
            new Point(0, 1),
            new Point(0, 0));

        /// <summary>
        /// Passing the field makes every element without its own value share this one brush as its
        /// default; static initializers run in textual order, so moving the field below this line
        /// would register null instead.
        /// </summary>
        public static readonly DependencyProperty TabItemHeaderBackgroundBrushProperty =
            DependencyProperty.RegisterAttached("TabItemHeaderBackgroundBrush", typeof(Brush), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(_defaultTabItemHeaderBackgroundBrush));


        public static Brush GetTabItemHeaderBackgroundBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TabItemHeaderBackgroundBrushProperty);
        }

        public static void SetTabItemHeaderBackgroundBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(TabItemHeaderBackgroundBrushProperty, value);
        }
        #endregion

        #region TabItemSelectedHeaderBackgroundBrush
        /// <summary>
        /// Selected-tab default with four stops, FromRgb setting alpha to 255, also running bottom
        /// to top; three stops sit in the lower quarter, so from 0.246 to 1.0 the height is one
        /// blend into the last color.
        /// </summary>
        private static LinearGradientBrush _defaultTabItemSelectedHeaderBackgroundBrush =
            new LinearGradientBrush(
            new GradientStopCollection
            {
                new GradientStop(Color.FromRgb(  103, 183, 245), 0.000),
                new GradientStop(Color.FromRgb(  150, 207, 251), 0.082),
                new GradientStop(Color.FromRgb(  192, 221, 243), 0.246),
                new GradientStop(Color.FromRgb(   10, 136, 231), 1.000)
            },
            new Point(0, 1),
            new Point(0, 0));

        /// <summary>
        /// Depends on the field above being initialized first, as with the unselected header
        /// default.
        /// </summary>
        public static readonly DependencyProperty TabItemSelectedHeaderBackgroundBrushProperty =
            DependencyProperty.RegisterAttached("TabItemSelectedHeaderBackgroundBrush", typeof(Brush), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(_defaultTabItemSelectedHeaderBackgroundBrush));

        public static Brush GetTabItemSelectedHeaderBackgroundBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TabItemSelectedHeaderBackgroundBrushProperty);
        }

        public static void SetTabItemSelectedHeaderBackgroundBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(TabItemSelectedHeaderBackgroundBrushProperty, value);
        }
        #endregion

        #region TabItemMouseOverHeaderBackgroundBrush
        /// <summary>
        /// Eight-stop mouse-over default; the stops at 0.0 and 1.0 share one color, so the bottom
        /// and top edges match.
        /// </summary>
        private static LinearGradientBrush _defaultTabItemMouseOverHeaderBackgroundBrush =
            new System.Windows.Media.LinearGradientBrush(new GradientStopCollection{
                new GradientStop(Color.FromRgb(150, 170, 207), 0.0),
                new GradientStop(Color.FromRgb(182, 202, 223), 0.1),
                new GradientStop(Color.FromRgb(195, 197, 255), 0.2),
                new GradientStop(Colors.WhiteSmoke, 0.3),
                new GradientStop(Color.FromRgb(196, 208, 239), 0.4),
                new GradientStop(Color.FromRgb(183, 194, 223), 0.6),
                new GradientStop(Color.FromRgb(149, 176, 207), 0.8),
                new GradientStop(Color.FromRgb(150, 170, 207), 1.0)
            },
            new Point(0, 1),
            new Point(0, 0));

        public static readonly DependencyProperty TabItemMouseOverHeaderBackgroundBrushProperty =
            DependencyProperty.RegisterAttached("TabItemMouseOverHeaderBackgroundBrush", typeof(Brush), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(_defaultTabItemMouseOverHeaderBackgroundBrush));

        public static Brush GetTabItemMouseOverHeaderBackgroundBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TabItemMouseOverHeaderBackgroundBrushProperty);
        }

        public static void SetTabItemMouseOverHeaderBackgroundBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(TabItemMouseOverHeaderBackgroundBrushProperty, value);
        }
        #endregion

        #region TabItemHeaderForeground
        /// <summary>
        /// Header text default is the shared White brush from Brushes.
        /// </summary>
        public static readonly DependencyProperty TabItemHeaderForegroundProperty =
            DependencyProperty.RegisterAttached("TabItemHeaderForeground", typeof(Brush), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(Brushes.White));


        public static Brush GetTabItemHeaderForeground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TabItemHeaderForegroundProperty);
        }

        public static void SetTabItemHeaderForeground(DependencyObject obj, Brush value)
        {
            obj.SetValue(TabItemHeaderForegroundProperty, value);
        }
        #endregion

        #region TabItemHeaderMouseOverForegroundProperty
        /// <summary>
        /// Default Aqua; the registered name drops the Property suffix that the region label
        /// carries, and XAML uses the registered name.
        /// </summary>
        public static readonly DependencyProperty TabItemHeaderMouseOverForegroundProperty =
            DependencyProperty.RegisterAttached("TabItemHeaderMouseOverForeground", typeof(Brush), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(Brushes.Aqua));

        public static Brush GetTabItemHeaderMouseOverForeground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TabItemHeaderMouseOverForegroundProperty);
        }

        public static void SetTabItemHeaderMouseOverForeground(DependencyObject obj, Brush value)
        {
            obj.SetValue(TabItemHeaderMouseOverForegroundProperty, value);
        }
        #endregion

        #region TabItemHeaderFontSize
        /// <summary>
        /// Declared as double, so the default literal must be 14.0; an int 14 would fail the type
        /// check at registration, the type initializer would throw, and every member of the class
        /// would become unusable.
        /// </summary>
        public static readonly DependencyProperty TabItemHeaderFontSizeProperty =
            DependencyProperty.RegisterAttached("TabItemHeaderFontSize", typeof(double), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(14.0));

        public static double GetTabItemHeaderFontSize(DependencyObject obj)
        {
            return (double)obj.GetValue(TabItemHeaderFontSizeProperty);
        }

        public static void SetTabItemHeaderFontSize(DependencyObject obj, double value)
        {
            obj.SetValue(TabItemHeaderFontSizeProperty, value);
        }
        #endregion

        #region TabItemHeaderBorderBrush
        /// <summary>
        /// Kept separate from BorderBrush so header borders and the control border can differ; both
        /// default to SteelBlue.
        /// </summary>
        public static readonly DependencyProperty TabItemHeaderBorderBrushProperty =
            DependencyProperty.RegisterAttached("TabItemHeaderBorderBrush", typeof(Brush), typeof(TabControlDictionaryProperties),
            new UIPropertyMetadata(Brushes.SteelBlue));

        public static Brush GetTabItemHeaderBorderBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TabItemHeaderBorderBrushProperty);
        }

        public static void SetTabItemHeaderBorderBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(TabItemHeaderBorderBrushProperty, value);
        }
        #endregion
    }
}
