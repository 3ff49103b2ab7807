namespace PriteTia.Styles
{
    using System.Windows;
    using System.Windows.Media;

    /// <summary>
    /// Defines attached properties in the scope of the ComboBoxDictionary.
    /// </summary>
    public class ComboBoxDictionaryProperties
    {
        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to apply rounded
        /// corners.
        /// </summary>
        public static readonly DependencyProperty CornerRadiusProperty =
            DependencyProperty.RegisterAttached(
                "CornerRadius",
                typeof(CornerRadius),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(new CornerRadius(0), OnCornerRadiusChanged));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to apply rounded
        /// corners to the text part of the ComboBox.
        /// </summary>
        public static readonly DependencyProperty TextPartCornerRadiusProperty =
            DependencyProperty.RegisterAttached(
                "TextPartCornerRadius",
                typeof(CornerRadius),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(new CornerRadius(0)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the text part of the ComboBox, when the mouse is over the ComboBox.
        /// </summary>
        public static readonly DependencyProperty HoverBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "HoverBackground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.White));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "ToggleButtonBackground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.Silver));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the selection part of the combobox named PART_ToggleButton, that is used, when the mouse is
        /// over it.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonHoverBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "ToggleButtonHoverBackground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.Gray));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the selection part of the combobox named PART_ToggleButton, that is used, when the part
        /// is pressed.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonBackgroundPressedProperty =
            DependencyProperty.RegisterAttached(
                "ToggleButtonBackgroundPressed",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.DarkGray));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to control the
        /// Foreground of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonForegroundProperty =
            DependencyProperty.RegisterAttached(
                "ToggleButtonForeground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.White));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the width
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonWidthProperty =
            DependencyProperty.RegisterAttached(
                "ToggleButtonWidth",
                typeof(double),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(18d));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the image
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonImageProperty =
            DependencyProperty.RegisterAttached(
                "ToggleButtonImage",
                typeof(ImageSource),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(null));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the width
        /// of the image part of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonImageWidthProperty =
            DependencyProperty.RegisterAttached(
                "ToggleButtonImageWidth",
                typeof(double),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(17d));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// bitmap scaling mode of the image part of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonBitmapScalingModeProperty =
            DependencyProperty.RegisterAttached(
                "ToggleButtonBitmapScalingMode",
                typeof(BitmapScalingMode),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(BitmapScalingMode.HighQuality));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the margin
        /// of the image part of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonImageMarginProperty =
            DependencyProperty.RegisterAttached(
                "ToggleButtonImageMargin",
                typeof(Thickness),
                typeof(ComboBoxDictionaryProperties),
                new UIPropertyMetadata(new Thickness(0)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the combobox, when the combobox is disabled.
        /// </summary>
        public static readonly DependencyProperty DisabledBackgroundBrushProperty =
            DependencyProperty.RegisterAttached(
                "DisabledBackgroundBrush",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.Gainsboro));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Foreground of the combobox, when the combobox is disabled.
        /// </summary>
        public static readonly DependencyProperty DisabledForegroundBrushProperty =
            DependencyProperty.RegisterAttached(
                "DisabledForegroundBrush",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.DarkGray));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the dropdown panel of the combobox.
        /// </summary>
        public static readonly DependencyProperty DropDownBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "DropDownBackground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.White));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// BorderBrush of the border around the dropdown panel of the combobox.
        /// </summary>
        public static readonly DependencyProperty DropDownBorderBrushProperty =
            DependencyProperty.RegisterAttached(
                "DropDownBorderBrush",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.DarkGray));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// BorderThickness of the border around the dropdown panel of the combobox.
        /// </summary>
        public static readonly DependencyProperty DropDownBorderThicknessProperty =
            DependencyProperty.RegisterAttached(
                "DropDownBorderThickness",
                typeof(Thickness),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(new Thickness(1)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to apply rounded
        /// corners to the border around the dropdown panel of the combobox.
        /// </summary>
        public static readonly DependencyProperty DropDownCornerRadiusProperty =
            DependencyProperty.RegisterAttached(
                "DropDownCornerRadius",
                typeof(CornerRadius),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(new CornerRadius(0)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define, if the
        /// dropdown panel of the ComboBox should show a Shadow.
        /// </summary>
        public static readonly DependencyProperty IsDropDownHasShadowProperty =
            DependencyProperty.RegisterAttached(
                "IsDropDownHasShadow",
                typeof(bool),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(false));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Margin of the ScrollViewer contained in the DropDown panel of the ComboBox.
        /// </summary>
        public static readonly DependencyProperty ScrollViewerMarginProperty =
            DependencyProperty.RegisterAttached(
                "ScrollViewerMargin",
                typeof(Thickness),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(new Thickness(0)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// maximum height of the dropdown panel of the ComboBox.
        /// </summary>
        public static readonly DependencyProperty MaxDropDownHeightProperty =
            DependencyProperty.RegisterAttached(
                "MaxDropDownHeight",
                typeof(double),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(200d));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to apply rounded
        /// corners to the ComboBoxItem.
        /// </summary>
        public static readonly DependencyProperty ComboBoxItemCornerRadiusProperty =
            DependencyProperty.RegisterAttached(
                "ComboBoxItemCornerRadius",
                typeof(CornerRadius),
                typeof(ComboBoxDictionaryProperties),
                new UIPropertyMetadata(new CornerRadius(0)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the ComboBoxItem.
        /// </summary>
        public static readonly DependencyProperty ComboBoxItemBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "ComboBoxItemBackground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(Brushes.White));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the ComboBoxItem, when the mouse is over the item.
        /// </summary>
        public static readonly DependencyProperty ComboBoxItemHoverBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "ComboBoxItemHoverBackground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new UIPropertyMetadata(Brushes.Transparent));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the ComboBoxItem, when the item is an alternaling item.
        /// </summary>
        public static readonly DependencyProperty ComboBoxItemAlternationBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "ComboBoxItemAlternationBackground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new UIPropertyMetadata(Brushes.Transparent));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Background of the selected ComboBoxItem.
        /// </summary>
        public static readonly DependencyProperty ComboBoxItemSelectedBackgroundProperty =
            DependencyProperty.RegisterAttached(
                "ComboBoxItemSelectedBackground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new UIPropertyMetadata(Brushes.Gray));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// Foreground of the selected ComboBoxItem.
        /// </summary>
        public static readonly DependencyProperty ComboBoxItemSelectedForegroundProperty =
            DependencyProperty.RegisterAttached(
                "ComboBoxItemSelectedForeground",
                typeof(Brush),
                typeof(ComboBoxDictionaryProperties),
                new UIPropertyMetadata(Brushes.Black));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the
        /// height of the ComboBoxItem.
        /// </summary>
        public static readonly DependencyProperty ComboBoxItemHeightProperty =
            DependencyProperty.RegisterAttached(
                "ComboBoxItemHeight",
                typeof(double?),
                typeof(ComboBoxDictionaryProperties),
                new UIPropertyMetadata(20d));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to define the margin
        /// of the ComboBoxItem.
        /// </summary>
        public static readonly DependencyProperty ComboBoxItemMarginProperty =
            DependencyProperty.RegisterAttached(
                "ComboBoxItemMargin",
                typeof(Thickness),
                typeof(ComboBoxDictionaryProperties),
                new UIPropertyMetadata(new Thickness(0, 0, 5, 0)));

        /// <summary>
        /// Attached property used specifically in the styles contained in the ComboBoxDictionary to apply a margin
        /// to the content of the ComboBox.
        /// </summary>
        public static readonly DependencyProperty ContentMarginProperty =
            DependencyProperty.RegisterAttached(
                "ContentMargin",
                typeof(Thickness),
                typeof(ComboBoxDictionaryProperties),
                new PropertyMetadata(new Thickness(4, 3, 4 + 19, 3)));

        /// <summary>
        /// Gets the CornerRadius property. This dependency property is used to apply rounded corners.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static CornerRadius GetCornerRadius(DependencyObject obj)
        {
            // With no value set, this returns a radius of 0. In that case the change callback has
            // never run for this object.
            return (CornerRadius)obj.GetValue(CornerRadiusProperty);
        }

        /// <summary>
        /// Sets the CornerRadius property. This dependency property is used to apply rounded corners.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetCornerRadius(DependencyObject obj, CornerRadius value)
        {
            // Setting a value different from the current one also rewrites TextPartCornerRadius on
            // the same object through OnCornerRadiusChanged. Setting the same value again does not
            // raise the callback.
            obj.SetValue(CornerRadiusProperty, value);
        }

        /// <summary>
        /// Method that is called when the value of the CornerRadius dependency property changes.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="e">The event data as DependencyPropertyChangedEventArgs.</param>
        private static void OnCornerRadiusChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            // This keeps only the left corners of the new radius and zeroes the right ones. The
            // text part then has rounded corners on its left side and square corners on its right.
            // For example, a CornerRadius of (4, 6, 8, 2) gives the text part (4, 0, 0, 2). The
            // result is written as a value on the same object, so it replaces any
            // TextPartCornerRadius set earlier. The callback runs only when CornerRadius actually
            // changes. An untouched CornerRadius therefore never writes here, and setting
            // TextPartCornerRadius after CornerRadius overrides the derived value until
            // CornerRadius changes again.
            SetTextPartCornerRadius(
                obj,
                new CornerRadius(
                    ((CornerRadius)e.NewValue).TopLeft,
                    0,
                    0,
                    ((CornerRadius)e.NewValue).BottomLeft));
        }

        /// <summary>
        /// Gets the TextPartCornerRadius property. This dependency property defines the rounded corners of the text
        /// part of the ComboBox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static CornerRadius GetTextPartCornerRadius(DependencyObject obj)
        {
            // This returns either the value derived from CornerRadius, a value set directly, or
            // the default of 0, whichever was applied last.
            return (CornerRadius)obj.GetValue(TextPartCornerRadiusProperty);
        }

        /// <summary>
        /// Sets the TextPartCornerRadius property. This dependency property defines the rounded corners of the text
        /// part of the ComboBox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetTextPartCornerRadius(DependencyObject obj, CornerRadius value)
        {
            // A value set here is replaced the next time CornerRadius changes, because
            // OnCornerRadiusChanged writes this property on the same object.
            obj.SetValue(TextPartCornerRadiusProperty, value);
        }

        /// <summary>
        /// Gets the HoverBackground property. This dependency property defines the Background of the text
        /// part of the ComboBox, when the mouse is over the ComboBox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetHoverBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.White. It can return null if null was set.
            return (Brush)obj.GetValue(HoverBackgroundProperty);
        }

        /// <summary>
        /// Sets the HoverBackground property. This dependency property defines the Background of the text
        /// part of the combobox, when the mouse is over the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetHoverBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(HoverBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the ToggleButtonBackground property. This dependency property defines the Background 
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetToggleButtonBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.Silver.
            return (Brush)obj.GetValue(ToggleButtonBackgroundProperty);
        }

        /// <summary>
        /// Sets the ToggleButtonBackground property. This dependency property defines the Background 
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetToggleButtonBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(ToggleButtonBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the ToggleButtonHoverBackground property. This dependency property defines the Background 
        /// of the selection part of the combobox named PART_ToggleButton, that is used, when the mouse is over it.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetToggleButtonHoverBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.Gray.
            return (Brush)obj.GetValue(ToggleButtonHoverBackgroundProperty);
        }

        /// <summary>
        /// Sets the ToggleButtonHoverBackground property. This dependency property defines the Background 
        /// of the selection part of the combobox named PART_ToggleButton, that is used, when the mouse is over it.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetToggleButtonHoverBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(ToggleButtonHoverBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the ToggleButtonBackgroundPressed property. This dependency property defines the Background 
        /// of the selection part of the combobox named PART_ToggleButton, that is used, when the part is pressed.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetToggleButtonBackgroundPressed(DependencyObject obj)
        {
            // With no value set, this returns Brushes.DarkGray.
            return (Brush)obj.GetValue(ToggleButtonBackgroundPressedProperty);
        }

        /// <summary>
        /// Sets the ToggleButtonBackgroundPressed property. This dependency property defines the Background 
        /// of the selection part of the combobox named PART_ToggleButton, that is used, when the part is pressed.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetToggleButtonBackgroundPressed(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(ToggleButtonBackgroundPressedProperty, value);
        }

        /// <summary>
        /// Gets the ToggleButtonForeground property. This dependency property controls the Foreground 
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetToggleButtonForeground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.White.
            return (Brush)obj.GetValue(ToggleButtonForegroundProperty);
        }

        /// <summary>
        /// Sets the ToggleButtonForeground property. This dependency property controls the Foreground 
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetToggleButtonForeground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(ToggleButtonForegroundProperty, value);
        }

        /// <summary>
        /// Gets the ToggleButtonWidth property. This dependency property defines the width 
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static double GetToggleButtonWidth(DependencyObject obj)
        {
            // With no value set, this returns 18. The cast holds because the property is
            // registered as double.
            return (double)obj.GetValue(ToggleButtonWidthProperty);
        }

        /// <summary>
        /// Sets the ToggleButtonWidth property. This dependency property defines the width 
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetToggleButtonWidth(DependencyObject obj, double value)
        {
            // The value is stored unchecked, because the registration has no validation callback.
            // This property is independent of ContentMargin, whose default right margin is
            // computed on its own.
            obj.SetValue(ToggleButtonWidthProperty, value);
        }

        /// <summary>
        /// Gets the ToggleButtonImage property. This dependency property defines the image 
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static ImageSource GetToggleButtonImage(DependencyObject obj)
        {
            // The default is null, so this returns null until an image is set.
            return (ImageSource)obj.GetValue(ToggleButtonImageProperty);
        }

        /// <summary>
        /// Sets the ToggleButtonImage property. This dependency property defines the image 
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetToggleButtonImage(DependencyObject obj, ImageSource value)
        {
            // Passing null clears the image back to the same state as the default.
            obj.SetValue(ToggleButtonImageProperty, value);
        }

        /// <summary>
        /// Gets the ToggleButtonImageWidth property. This dependency property defines the width of the image part
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static double GetToggleButtonImageWidth(DependencyObject obj)
        {
            // With no value set, this returns 17, one less than the default ToggleButtonWidth of
            // 18.
            return (double)obj.GetValue(ToggleButtonImageWidthProperty);
        }

        /// <summary>
        /// Sets the ToggleButtonImageWidth property. This dependency property defines the width of the image part
        /// of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetToggleButtonImageWidth(DependencyObject obj, double value)
        {
            // The value is stored unchecked and is not tied to ToggleButtonWidth.
            obj.SetValue(ToggleButtonImageWidthProperty, value);
        }

        /// <summary>
        /// Gets the ToggleButtonBitmapScalingMode property. This dependency property defines the bitmap scaling mode
        /// of the image part of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static BitmapScalingMode GetToggleButtonBitmapScalingMode(DependencyObject obj)
        {
            // With no value set, this returns BitmapScalingMode.HighQuality.
            return (BitmapScalingMode)obj.GetValue(ToggleButtonBitmapScalingModeProperty);
        }

        /// <summary>
        /// Sets the ToggleButtonBitmapScalingMode property. This dependency property defines the bitmap scaling mode
        /// of the image part of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetToggleButtonBitmapScalingMode(DependencyObject obj, BitmapScalingMode value)
        {
            // Any BitmapScalingMode value is stored as given.
            obj.SetValue(ToggleButtonBitmapScalingModeProperty, value);
        }

        /// <summary>
        /// Gets the ToggleButtonImageMargin property. This dependency property defines the margin
        /// of the image part of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Thickness GetToggleButtonImageMargin(DependencyObject obj)
        {
            // With no value set, this returns a margin of 0 on all sides.
            return (Thickness)obj.GetValue(ToggleButtonImageMarginProperty);
        }

        /// <summary>
        /// Sets the ToggleButtonImageMargin property. This dependency property defines the margin
        /// of the image part of the selection part of the combobox named PART_ToggleButton.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetToggleButtonImageMargin(DependencyObject obj, Thickness value)
        {
            // The value is stored unchecked, so negative margins are kept as given.
            obj.SetValue(ToggleButtonImageMarginProperty, value);
        }

        /// <summary>
        /// Gets the DisabledBackgroundBrush property. This dependency property defines the Background of the combobox,
        /// when the combobox is disabled.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetDisabledBackgroundBrush(DependencyObject obj)
        {
            // With no value set, this returns Brushes.Gainsboro.
            return (Brush)obj.GetValue(DisabledBackgroundBrushProperty);
        }

        /// <summary>
        /// Sets the DisabledBackgroundBrush property. This dependency property defines the Background of the combobox,
        /// when the combobox is disabled.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetDisabledBackgroundBrush(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(DisabledBackgroundBrushProperty, value);
        }

        /// <summary>
        /// Gets the DisabledForegroundBrush property. This dependency property defines the Foreground of the combobox,
        /// when the combobox is disabled.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetDisabledForegroundBrush(DependencyObject obj)
        {
            // With no value set, this returns Brushes.DarkGray.
            return (Brush)obj.GetValue(DisabledForegroundBrushProperty);
        }

        /// <summary>
        /// Sets the DisabledForegroundBrush property. This dependency property defines the Foreground of the combobox,
        /// when the combobox is disabled.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetDisabledForegroundBrush(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(DisabledForegroundBrushProperty, value);
        }

        /// <summary>
        /// Gets the DropDownBackground property. This dependency property defines the Background of the dropdown panel
        /// of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetDropDownBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.White.
            return (Brush)obj.GetValue(DropDownBackgroundProperty);
        }

        /// <summary>
        /// Sets the DropDownBackground property. This dependency property defines the Background of the dropdown panel
        /// of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetDropDownBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(DropDownBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the DropDownBorderBrush property. This dependency property defines the BorderBrush of the border
        /// around the dropdown panel of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetDropDownBorderBrush(DependencyObject obj)
        {
            // With no value set, this returns Brushes.DarkGray.
            return (Brush)obj.GetValue(DropDownBorderBrushProperty);
        }

        /// <summary>
        /// Sets the DropDownBorderBrush property. This dependency property defines the BorderBrush of the border
        /// around the dropdown panel of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetDropDownBorderBrush(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(DropDownBorderBrushProperty, value);
        }

        /// <summary>
        /// Gets the DropDownBorderThickness property. This dependency property defines the BorderThickness of the border
        /// around the dropdown panel of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Thickness GetDropDownBorderThickness(DependencyObject obj)
        {
            // With no value set, this returns a uniform thickness of 1.
            return (Thickness)obj.GetValue(DropDownBorderThicknessProperty);
        }

        /// <summary>
        /// Sets the DropDownBorderThickness property. This dependency property defines the BorderThickness of the border
        /// around the dropdown panel of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetDropDownBorderThickness(DependencyObject obj, Thickness value)
        {
            // The value is stored unchecked.
            obj.SetValue(DropDownBorderThicknessProperty, value);
        }

        /// <summary>
        /// Gets the DropDownCornerRadius property. This dependency property defines the rounded corners of the border
        /// around the dropdown panel of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static CornerRadius GetDropDownCornerRadius(DependencyObject obj)
        {
            // With no value set, this returns a radius of 0. It is separate from CornerRadius, and
            // changing CornerRadius does not update it.
            return (CornerRadius)obj.GetValue(DropDownCornerRadiusProperty);
        }

        /// <summary>
        /// Sets the DropDownCornerRadius property. This dependency property defines the rounded corners of the border
        /// around the dropdown panel of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetDropDownCornerRadius(DependencyObject obj, CornerRadius value)
        {
            // No callback is registered for this property, so setting it affects nothing else.
            obj.SetValue(DropDownCornerRadiusProperty, value);
        }

        /// <summary>
        /// Gets the IsDropDownHasShadow property. This dependency property defines, if the dropdown panel of the combobox
        /// should show a Shadow.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static bool GetIsDropDownHasShadow(DependencyObject obj)
        {
            // With no value set, this returns false.
            return (bool)obj.GetValue(IsDropDownHasShadowProperty);
        }

        /// <summary>
        /// Sets the IsDropDownHasShadow property. This dependency property defines, if the dropdown panel of the combobox
        /// should show a Shadow.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetIsDropDownHasShadow(DependencyObject obj, bool value)
        {
            // The value is stored as given, with no side effects.
            obj.SetValue(IsDropDownHasShadowProperty, value);
        }

        /// <summary>
        /// Gets the ScrollViewerMargin property. This dependency property defines the Margin of the ScrollViewer 
        /// contained in the DropDown panel of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Thickness GetScrollViewerMargin(DependencyObject obj)
        {
            // With no value set, this returns a margin of 0 on all sides.
            return (Thickness)obj.GetValue(ScrollViewerMarginProperty);
        }

        /// <summary>
        /// Sets the ScrollViewerMargin property. This dependency property defines the Margin of the ScrollViewer 
        /// contained in the DropDown panel of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetScrollViewerMargin(DependencyObject obj, Thickness value)
        {
            // The value is stored unchecked.
            obj.SetValue(ScrollViewerMarginProperty, value);
        }

        /// <summary>
        /// Gets the MaxDropDownHeight property. This dependency property defines the  maximum height of the dropdown panel 
        /// of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static double GetMaxDropDownHeight(DependencyObject obj)
        {
            // With no value set, this returns 200. The cast holds because the property is
            // registered as double.
            return (double)obj.GetValue(MaxDropDownHeightProperty);
        }

        /// <summary>
        /// Sets the MaxDropDownHeight property. This dependency property defines the  maximum height of the dropdown panel 
        /// of the combobox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetMaxDropDownHeight(DependencyObject obj, double value)
        {
            // The value is stored unchecked, because the registration has no validation callback.
            obj.SetValue(MaxDropDownHeightProperty, value);
        }

        /// <summary>
        /// Gets the ComboBoxItemCornerRadiusProperty. This dependency property is used to apply rounded corners 
        /// to the ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static CornerRadius GetComboBoxItemCornerRadius(DependencyObject obj)
        {
            // With no value set, this returns a radius of 0. It is separate from CornerRadius.
            return (CornerRadius)obj.GetValue(ComboBoxItemCornerRadiusProperty);
        }

        /// <summary>
        /// Sets the ComboBoxItemCornerRadiusProperty. This dependency property is used to apply rounded corners 
        /// to the ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetComboBoxItemCornerRadius(DependencyObject obj, CornerRadius value)
        {
            // No callback is registered for this property, so setting it affects nothing else.
            obj.SetValue(ComboBoxItemCornerRadiusProperty, value);
        }

        /// <summary>
        /// Gets the ComboBoxItemBackground property. This dependency property defines the Background of the ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetComboBoxItemBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.White.
            return (Brush)obj.GetValue(ComboBoxItemBackgroundProperty);
        }

        /// <summary>
        /// Sets the ComboBoxItemBackground property. This dependency property defines the Background of the ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetComboBoxItemBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(ComboBoxItemBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the ComboBoxItemHoverBackground property. This dependency property defines the  
        /// Background of the ComboBoxItem, when the mouse is over the item.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetComboBoxItemHoverBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.Transparent.
            return (Brush)obj.GetValue(ComboBoxItemHoverBackgroundProperty);
        }

        /// <summary>
        /// Sets the ComboBoxItemHoverBackground property. This dependency property defines the  
        /// Background of the ComboBoxItem, when the mouse is over the item.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetComboBoxItemHoverBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(ComboBoxItemHoverBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the ComboBoxItemAlternationBackground property. This dependency property defines the  
        /// Background of the ComboBoxItem, when the item is an alternaling item.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetComboBoxItemAlternationBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.Transparent, which is the same default as
            // the hover background.
            return (Brush)obj.GetValue(ComboBoxItemAlternationBackgroundProperty);
        }

        /// <summary>
        /// Sets the ComboBoxItemAlternationBackground property. This dependency property defines the  
        /// Background of the ComboBoxItem, when the item is an alternaling item.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetComboBoxItemAlternationBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(ComboBoxItemAlternationBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the ComboBoxItemSelectedBackground property. This dependency property defines the  
        /// Background of the selected ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetComboBoxItemSelectedBackground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.Gray.
            return (Brush)obj.GetValue(ComboBoxItemSelectedBackgroundProperty);
        }

        /// <summary>
        /// Sets the ComboBoxItemSelectedBackground property. This dependency property defines the  
        /// Background of the selected ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetComboBoxItemSelectedBackground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(ComboBoxItemSelectedBackgroundProperty, value);
        }

        /// <summary>
        /// Gets the ComboBoxItemSelectedForeground property. This dependency property defines the  
        /// Foreground of the selected ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Brush GetComboBoxItemSelectedForeground(DependencyObject obj)
        {
            // With no value set, this returns Brushes.Black.
            return (Brush)obj.GetValue(ComboBoxItemSelectedForegroundProperty);
        }

        /// <summary>
        /// Sets the ComboBoxItemSelectedForeground property. This dependency property defines the  
        /// Foreground of the selected ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetComboBoxItemSelectedForeground(DependencyObject obj, Brush value)
        {
            // A null value is stored as given, and it does not restore the default brush.
            obj.SetValue(ComboBoxItemSelectedForegroundProperty, value);
        }

        /// <summary>
        /// Gets the ComboBoxItemHeight property. This dependency property defines the height of  
        /// the ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static double? GetComboBoxItemHeight(DependencyObject obj)
        {
            // The property is registered as a nullable double, so this returns null when null was
            // set. Without a value it returns the boxed default of 20, which unboxes to a double?
            // with the value 20.
            return (double?)obj.GetValue(ComboBoxItemHeightProperty);
        }

        /// <summary>
        /// Sets the ComboBoxItemHeight property. This dependency property defines the height of  
        /// the ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetComboBoxItemHeight(DependencyObject obj, double? value)
        {
            // Null is accepted here because the property type is nullable. Storing null differs
            // from clearing the value, which brings back the default of 20.
            obj.SetValue(ComboBoxItemHeightProperty, value);
        }

        /// <summary>
        /// Gets the ComboBoxItemMargin property. This dependency property defines the Margin of  
        /// the ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Thickness GetComboBoxItemMargin(DependencyObject obj)
        {
            // With no value set, this returns (0, 0, 5, 0), which is a right margin of 5 only.
            return (Thickness)obj.GetValue(ComboBoxItemMarginProperty);
        }

        /// <summary>
        /// Sets the ComboBoxItemMargin property. This dependency property defines the Margin of  
        /// the ComboBoxItem.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetComboBoxItemMargin(DependencyObject obj, Thickness value)
        {
            // The value is stored unchecked.
            obj.SetValue(ComboBoxItemMarginProperty, value);
        }

        /// <summary>
        /// Gets the ContentMargin property. This dependency property applies a Margin to the  
        /// content of the ComboBox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <returns>The dependency property.</returns>
        public static Thickness GetContentMargin(DependencyObject obj)
        {
            // With no value set, this returns (4, 3, 23, 3). The right side is 4 + 19, so it is 19
            // wider than the left.
            return (Thickness)obj.GetValue(ContentMarginProperty);
        }

        /// <summary>
        /// Sets the ContentMargin property. This dependency property applies a Margin to the  
        /// content of the ComboBox.
        /// </summary>
        /// <param name="obj">obj as DependencyObject.</param>
        /// <param name="value">The value of the dependency property.</param>
        public static void SetContentMargin(DependencyObject obj, Thickness value)
        {
            // A value set here replaces the whole default, including the extra 19 on the right. It
            // is not adjusted when ToggleButtonWidth changes.
            obj.SetValue(ContentMarginProperty, value);
        }
    }
}
