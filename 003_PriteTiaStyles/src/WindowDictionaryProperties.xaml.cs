/*
 * Adds window behaviour and a set of attached properties for a window style. When a window loads
 * with WindowAllowAnimation on, it is moved into its screen's work area and faded and scaled in,
 * and handlers are hooked to its StateChanged and Closing events. Those handlers send minimize,
 * restore-from-minimize, maximize and close through the animation methods, and a maximize is
 * replaced by a manual resize to the work area in MaximizingNormalize. The saved opacity, the
 * saved restore geometry and the minimize and close flags are static fields, so every window
 * handled here shares them. The code must raise each flag before it changes WindowState or calls
 * Close, and clear it afterwards, because the same handlers see those changes.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Windows.Media.Effects;
using System.Windows.Forms;
using System.Windows.Media.Animation;
using System.Windows.Input;
using System.ComponentModel;

namespace PriteTia.Styles
{
    public partial class WindowDictionaryProperties : ResourceDictionary
    {
        /// <summary>
        /// Last WindowState the StateChanged handler recorded, used to tell a change from Minimized
        /// to Normal (a restore) apart from other changes. Unlike the other state here it is an
        /// instance field, so the lambdas in Window_Loaded reach it through this dictionary
        /// instance.
        /// </summary>
        WindowState _prvWindState;
        /// <summary>
        /// True from the start of AnimationMinimizeWindow until its fade completes. While it is
        /// set, the StateChanged handler skips its minimize and restore branches, so the code's own
        /// switch to Normal and back to Minimized does not start another minimize or restore.
        /// </summary>
        static bool _isMinimizingAnimation;
        /// <summary>
        /// True while a close allowed by CloseWindow is under way. The Closing handler lets a close
        /// through only when this is set, and otherwise cancels it and calls CloseWindow. Being
        /// static, it is one flag for all windows.
        /// </summary>
        static bool _isClosingAnimation;
        /// <summary>
        /// Width and height saved by MaximizingNormalize just before it maximizes, and used as the
        /// restore size. The default 0 means nothing has been saved yet, and a restore then falls
        /// back to the work area size minus 50.
        /// </summary>
        static double _initW, _initH;
        /// <summary>
        /// Left and top saved before maximizing. DoNormalize moves the window back there when
        /// MaximizingNormalize restores with location.
        /// </summary>
        static double _initLeft, _initTop;
        /// <summary>
        /// Opacity that every fade-in and restore brings the window back to. It is read from the
        /// window's Opacity when it opens and forced to 1 if that was 0, so later fade-ins never
        /// end fully transparent.
        /// </summary>
        static double _savedOpacity;

        /// <summary>
        /// Load-time setup for a window; sender is used both as a DependencyObject for the attached
        /// properties and as a Window for its geometry and events.
        /// </summary>
        private void Window_Loaded(object sender, EventArgs e)
        {
            // When WindowAllowAnimation is false, everything up to the owner centering is skipped:
            // no event hooks, no work area clamp and no title bar image default.
            if (GetWindowAllowAnimation(sender as DependencyObject))
            {
                // A window without its own TitleBarImage gets its Icon copied into it; a value
                // already set is left alone.
                if (GetTitleBarImage(sender as DependencyObject) == null)
                    SetTitleBarImage(sender as DependencyObject, (sender as Window).Icon);

                // The clamp runs before the open animation starts, so the fade-in happens at the
                // clamped position.
                EnsureWindowInWorkArea(sender as Window);

                // Besides animating, this records the window's current Opacity in _savedOpacity,
                // which the check below depends on.
                AnimationOpenWindow(sender as Window);

                // A window opened with Opacity 0 would make every later fade-in end at 0, so the
                // saved value is replaced by 1 here. The open animation above was already built
                // with the 0 target, because this check runs after it.
                if (_savedOpacity == 0)
                {
                    _savedOpacity = 1;
                }

                (sender as Window).StateChanged += new EventHandler((wnd, arg) =>
                {
                    // Restore from minimized: the previous state was Minimized, the state is now
                    // Normal, and no minimize animation is running, so the restore effect plays.
                    // The flag check matters because AnimationMinimizeWindow itself sets Normal
                    // and then Minimized.
                    if (_prvWindState == WindowState.Minimized && (wnd as Window).WindowState == WindowState.Normal && !_isMinimizingAnimation)
                    {
                        AnimationNormalizeWindow(wnd as Window);
                    }
                    else if (_prvWindState != WindowState.Minimized && (wnd as Window).WindowState == WindowState.Minimized && !_isMinimizingAnimation)
                    {
                        // A new minimize, where the previous state was not Minimized, goes through
                        // MinimizeWindow. A second Minimized report while already minimized
                        // matches nothing, because the previous state is then already Minimized.
                        MinimizeWindow(wnd as Window);
                    }
                    else if ((wnd as Window).WindowState == WindowState.Maximized)
                    {
                        // Maximize is not kept as a WindowState: the state is recorded, set back
                        // to Normal, and the window is resized by hand. When StateChanged is
                        // raised for that switch to Normal, no branch matches because the previous
                        // state is Maximized, so that pass only records Normal.
                        _prvWindState = (wnd as Window).WindowState;
                        (wnd as Window).WindowState = WindowState.Normal;
                        // MaximizingNormalize toggles. A window not yet at its target size is
                        // maximized, and one already at it is restored; true means such a restore
                        // returns to the saved left and top.
                        MaximizingNormalize(wnd as Window, true);
                    }

                    // Recorded after every branch, so the next event compares against the state
                    // just seen. In the maximize branch this is Normal, since the state was
                    // changed above.
                    _prvWindState = (wnd as Window).WindowState;
                });

                // Starts as Normal, so the first minimize counts as a change from a non-minimized
                // state.
                _prvWindState = WindowState.Normal;

                (sender as Window).Closing += new System.ComponentModel.CancelEventHandler((wnd, arg) =>
                {
                    // Any close not started by CloseWindow is cancelled here and replayed through
                    // CloseWindow. CloseWindow raises the shared Closing event and may animate,
                    // and it sets the flag before its own Close call so that second pass goes
                    // through.
                    if (!_isClosingAnimation)
                    {
                        // This first close attempt must not proceed: in the non-animated path
                        // CloseWindow only queues Close, and in the animated path Close comes
                        // after the fade.
                        arg.Cancel = true;
                        CloseWindow(wnd as Window);
                    }
                });
            }

            // Owner centering runs for every window, even with WindowAllowAnimation off. It also
            // runs after EnsureWindowInWorkArea, so its result is only kept non-negative and is
            // not clamped to the work area again.
            IfNeedApplyWindowStartupLocation(sender as Window);
        }

        /// <summary>
        /// Centers the window on its owner by lining up their centers. Example: an owner at Left
        /// 100 with Width 800 and a window of Width 400 give Left = 100 + 400 - 200 = 300; Top is
        /// computed the same way from the heights.
        /// </summary>
        void IfNeedApplyWindowStartupLocation(Window window)
        {
            try
            {
                // Without an owner, or with any other startup location, the window keeps its
                // current position.
                if (window.Owner != null && window.WindowStartupLocation == WindowStartupLocation.CenterOwner)
                {
                    window.Left = window.Owner.Left + (window.Owner.Width / 2) - (window.Width / 2);
                    window.Top = window.Owner.Top + (window.Owner.Height / 2) - (window.Height / 2);

                    // A window larger than its owner, or an owner near the screen's left or top
                    // edge, gives a negative position. Only that side is clamped to 0; the right
                    // and bottom edges are not checked.
                    if (window.Left < 0)
                        window.Left = 0;

                    if (window.Top < 0)
                        window.Top = 0;
                }
            }
            catch (Exception)
            {
                //if can't find owner properties - skip them
            }
        }

        /// <summary>
        /// Raised by CloseWindow before each close, with the window as sender; any handler may set
        /// Cancel to keep the window open. Being static, one subscription sees closes from all
        /// windows.
        /// </summary>
        public static event EventHandler<CancelEventArgs> Closing;

        /// <summary>
        /// Returns Work area for proper Screen, depending on winLeft argument. If there is no proper operational screen, returns the primary screen Work area.
        /// </summary>
        /// <returns>Returns Rect, parameters of the right screen work area</returns>
        public static Rect WindowWorkArea(double winLeft, double winWidth = 0)
        {
            // The screen is chosen only by the window's horizontal center, winLeft + winWidth / 2,
            // tested against each screen's bounds (left edge included, right edge excluded);
            // vertical position is not used. Example: with screens at 0-1920 and 1920-3840,
            // winLeft 1800 and winWidth 400 give a center of 2000, so the second screen is picked.
            // A NaN width makes every comparison false, so no screen matches.
            Screen workScreen = Screen.AllScreens.FirstOrDefault(scr => (winLeft + winWidth / 2) >= scr.Bounds.Left && (winLeft + winWidth / 2) < scr.Bounds.Right) ?? null;
            // A non-primary screen yields its full Bounds, not its work area. The primary screen,
            // or no match at all, yields SystemParameters.WorkArea with 2 taken off its height.
            if(workScreen != null && !workScreen.Primary)
                return new Rect(workScreen.Bounds.Left, workScreen.Bounds.Top, workScreen.Bounds.Width, workScreen.Bounds.Height);
            else
                return new Rect(SystemParameters.WorkArea.X, SystemParameters.WorkArea.Y, SystemParameters.WorkArea.Width, SystemParameters.WorkArea.Height - 2);
        }

        /// <summary>
        /// The close runs in this order: raise the shared Closing event, then either animate or
        /// close once the dispatcher is free, outside any Closing handler. When the close is
        /// cancelled, the window stays open and nothing else happens.
        /// </summary>
        public static void CloseWindow(Window w)
        {
            // A new args object on each call, so Cancel starts false and only the Closing
            // subscribers can set it.
            CancelEventArgs args = new CancelEventArgs();

            // With no subscribers, the close simply goes ahead.
            if (Closing != null)
                Closing(w, args);

            // When a subscriber cancels, nothing else happens, and the window stays open because
            // its own close was already cancelled by the Closing handler.
            if (args.Cancel == false)
            {
                // WindowAnimatedClose selects the animated path. AnimationCloseWindow sets
                // _isClosingAnimation itself and calls Close when the fade completes.
                if (GetWindowAnimatedClose(w))
                {
                    AnimationCloseWindow(w);
                }
                else
                {
                    // The flag is set before Close is queued, so the window's Closing handler lets
                    // that close through instead of cancelling it and calling CloseWindow again.
                    _isClosingAnimation = true;
                    w.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        w.Close();
                        // Cleared after Close returns, so any later close is once more routed
                        // through CloseWindow.
                        _isClosingAnimation = false;
                    }));
                }
            }
        }

        /// <summary>
        /// Minimizes with a fade when WindowAnimatedMinimize is true. Otherwise it sets Minimized
        /// directly, which is no change for a window the system has already minimized.
        /// </summary>
        static void MinimizeWindow(Window w)
        {
            if (GetWindowAnimatedMinimize(w))
                AnimationMinimizeWindow(w);
            else
                w.WindowState = WindowState.Minimized;
        }

        /// <summary>
        /// Pulls a window back inside its screen's work area. Negative Left and Top become 0 first,
        /// the work area is then looked up from the clamped left, and each axis is shrunk to fit
        /// and shifted so its far edge is inside. Example on a 1920-wide work area at Left 0: Left
        /// 1700 with Width 400 ends at 2100, so Left becomes 1520. A Width of 2500 is first cut to
        /// 1920, giving Left 0.
        /// </summary>
        static void EnsureWindowInWorkArea(Window w)
        {
            if (w.Left < 0)
                w.Left = 0;

            if (w.Top < 0)
                w.Top = 0;

            // Looked up after the clamp, so a window that started at a negative Left is matched
            // against the screen around its new center.
            Rect workArea = WindowWorkArea(w.Left, w.Width);

            // Each axis is skipped when its size is infinite. A NaN size passes this check but
            // then fails every comparison below, so that axis is left as it is.
            if (!double.IsInfinity(w.Width))
            {
                if (w.Width > workArea.Width)
                    w.Width = workArea.Width;

                if (w.Left + w.Width > workArea.Left + workArea.Width)
                    w.Left = workArea.Left + workArea.Width - w.Width;
            }

            if (!double.IsInfinity(w.Height))
            {
                // The height cap is the work area height; on the primary screen that is 2 less
                // than SystemParameters.WorkArea, as WindowWorkArea returns it.
                if (w.Height > workArea.Height)
                    w.Height = workArea.Height;

                // The bottom is checked against the work area's Top + Height, so a work area that
                // does not start at 0 is measured from its own top.
                if (w.Top + w.Height > workArea.Top + workArea.Height)
                    w.Top = workArea.Top + workArea.Height - w.Height;
            }
        }

        #region Animation Functions

        /// <summary>
        /// Applies opacity animation for opening window.
        /// </summary>
        static void AnimationOpenWindow(Window w)
        {
            // Recorded before the WindowAnimatedOpen check, so later fades use the window's
            // starting opacity even when the open animation is off.
            _savedOpacity = w.Opacity;

            if (GetWindowAnimatedOpen(w))
            {
                // Fades from 0 to the saved opacity over 200 ms, while the scale below takes 150
                // ms, so the size settles before the fade ends.
                DoubleAnimation opacAnimation = new DoubleAnimation()
                {
                    Duration = new Duration(TimeSpan.FromMilliseconds(200)),
                    From = 0,
                    To = _savedOpacity
                };
                // Removing the animation on completion hands Opacity back to its base value, which
                // equals the saved opacity. It also lets later code set Opacity without a held
                // animation value overriding it.
                opacAnimation.Completed += new EventHandler((o, e) =>
                    {
                        w.BeginAnimation(Window.OpacityProperty, null);
                    });

                w.BeginAnimation(Window.OpacityProperty, opacAnimation);

                // A new ScaleTransform replaces any RenderTransform the window had. Scaling about
                // the center point (0.5, 0.5) makes the window grow outward from its middle.
                ScaleTransform scaleTran = new ScaleTransform(1, 1);
                w.RenderTransform = scaleTran;
                w.RenderTransformOrigin = new Point(0.5, 0.5);
                DoubleAnimation scaleAnimation = new DoubleAnimation()
                {
                    From = 0,
                    To = 1,
                    Duration = new Duration(TimeSpan.FromMilliseconds(150))
                };
                
                // One animation object drives both axes, so X and Y grow together from 0 to 1. It
                // is not removed afterwards, so the transform holds 1 when done.
                scaleTran.BeginAnimation(ScaleTransform.ScaleXProperty, scaleAnimation);
                scaleTran.BeginAnimation(ScaleTransform.ScaleYProperty, scaleAnimation);
            }
        }

        /// <summary>
        /// Applies opacity animation for closing window.
        /// </summary>
        static void AnimationCloseWindow(Window w)
        {
            // Set first, so the Close issued when the fade completes passes the Closing handler
            // instead of being cancelled again.
            _isClosingAnimation = true;
            // The fade always starts at 1, whatever the saved opacity, and lasts 300 ms. The scale
            // to 0 lasts 250 ms, so the window has shrunk away just before the fade completes.
            DoubleAnimation opacAnimation = new DoubleAnimation()
            {
                Duration = new Duration(TimeSpan.FromMilliseconds(300)),
                From = 1,
                To = 0
            };
            // Close runs only when the fade completes, and the flag is cleared after Close
            // returns.
            opacAnimation.Completed += new EventHandler((o, e) =>
                {
                    w.Close();
                    _isClosingAnimation = false;
                });

            w.BeginAnimation(Window.OpacityProperty, opacAnimation);

            // A fresh transform means the shrink starts from full size even if an earlier
            // transform ended at another scale.
            ScaleTransform scaleTran = new ScaleTransform(1, 1);
            w.RenderTransform = scaleTran;
            w.RenderTransformOrigin = new Point(0.5, 0.5);
            DoubleAnimation scaleAnimation = new DoubleAnimation()
            {
                From = 1,
                To = 0,
                Duration = new Duration(TimeSpan.FromMilliseconds(250))
            };

            scaleTran.BeginAnimation(ScaleTransform.ScaleXProperty, scaleAnimation);
            scaleTran.BeginAnimation(ScaleTransform.ScaleYProperty, scaleAnimation);
            
        }

        /// <summary>
        /// Applies opacity animation for minimizing window.
        /// </summary>
        static void AnimationMinimizeWindow(Window w)
        {
            TimeSpan time = TimeSpan.FromMilliseconds(150);
            // The flag goes up before any WindowState change below. StateChanged raised for the
            // switch to Normal, and later to Minimized, then skips its minimize and restore
            // branches.
            _isMinimizingAnimation = true;
            // The system has already minimized the window; putting it back to Normal keeps it on
            // screen so the fade can be seen.
            w.WindowState = System.Windows.WindowState.Normal;

            // Fades over 300 ms from the saved opacity to half of it. With an opacity of 1 it ends
            // at 0.5, not 0, before the window is minimized.
            DoubleAnimation opacAnimation = new DoubleAnimation()
            {
                From = _savedOpacity,
                To = _savedOpacity * 0.5,
                Duration = new Duration(TimeSpan.FromMilliseconds(300)),
            };
            // The order matters here. Minimized is set while the flag is still true, then the
            // opacity animation is removed so a restored window returns at its base opacity, and
            // only then is the flag cleared.
            opacAnimation.Completed += new EventHandler((o, e) =>
            {
                w.WindowState = System.Windows.WindowState.Minimized;
                w.BeginAnimation(Window.OpacityProperty, null);
                _isMinimizingAnimation = false;
            });

            w.BeginAnimation(Window.OpacityProperty, opacAnimation);
        }

        /// <summary>
        /// Plays a quick effect after the window returns from Minimized, and only when
        /// WindowAnimatedMinimize is on. Every part lasts 10 ms: opacity goes from 0 to the saved
        /// value, Top from the primary work area height to the current Top, Left from one tenth
        /// across the primary screen to the current Left, and horizontal scale from 0 to 1.
        /// </summary>
        static void AnimationNormalizeWindow(Window w)
        {
            if (GetWindowAnimatedMinimize(w))
            {
                TimeSpan time = TimeSpan.FromMilliseconds(10);
                DoubleAnimation opacAnimation = new DoubleAnimation()
                {
                    From = 0,
                    To = _savedOpacity,
                    Duration = new Duration(time)
                };
                opacAnimation.Completed += new EventHandler((o, e) =>
                {
                    // Each Completed handler here removes its animation so the property returns to
                    // its base value. For Top and Left that base is the position used as the To
                    // value, so nothing jumps.
                    w.BeginAnimation(Window.OpacityProperty, null); ;
                });

                w.BeginAnimation(Window.OpacityProperty, opacAnimation);

                // The start value is the primary screen's work area height whichever screen holds
                // the window, so the window slides from that height into its own Top.
                DoubleAnimation topAnimation = new DoubleAnimation()
                {
                    From = SystemParameters.WorkArea.Height,
                    To = w.Top,
                    Duration = new Duration(time)
                };
                topAnimation.Completed += new EventHandler((o, e) =>
                {
                    w.BeginAnimation(Window.TopProperty, null); ;
                });

                w.BeginAnimation(Window.TopProperty, topAnimation);

                // Example: a primary screen with Bounds Left 0 and Width 1920 gives a start Left
                // of 192. Without a primary screen the Left animation is skipped, and only Top,
                // opacity and scale run.
                Screen priScreen = Screen.AllScreens.FirstOrDefault(scr => scr.Primary == true) ?? null;
                if (priScreen != null)
                {
                    DoubleAnimation leftAnimation = new DoubleAnimation()
                    {
                        From = priScreen.Bounds.Left + priScreen.Bounds.Width / 10,
                        To = w.Left,
                        Duration = new Duration(time)
                    };
                    leftAnimation.Completed += new EventHandler((o, e) =>
                    {
                        w.BeginAnimation(Window.LeftProperty, null); ;
                    });

                    w.BeginAnimation(Window.LeftProperty, leftAnimation);
                }

                // Only ScaleX is animated, so the window widens from a vertical line while its
                // height stays unscaled. This animation is not removed, so ScaleX holds 1
                // afterwards.
                ScaleTransform scaleTran = new ScaleTransform(1, 1);
                w.RenderTransform = scaleTran;
                w.RenderTransformOrigin = new Point(0.5, 0.5);
                DoubleAnimation scaleAnimation = new DoubleAnimation()
                {
                    From = 0,
                    To = 1,
                    Duration = new Duration(time)
                };
                scaleTran.BeginAnimation(ScaleTransform.ScaleXProperty, scaleAnimation);
            }
        }

        /// <summary>
        /// Toggles between maximized-to-work-area and restored. The window counts as maximized only
        /// when both axes already equal their targets: the work area size when MaxWidth or
        /// MaxHeight is infinite, otherwise the Max value. If either axis differs, the window is
        /// maximized.
        /// </summary>
        public static void MaximizingNormalize(Window w, bool _isRestoreWindowLocation)
        {
            // The work area comes from the window's current horizontal center, so a window
            // spanning two screens maximizes onto the screen holding its middle.
            Rect workArea = WindowWorkArea(w.Left, w.Width);

            // We want to only maximize to the current workArea, which is not always the current Display resolution now.
            double newWidth;
            double newHeight;

            // Maximize window
            if ((double.IsInfinity(w.MaxWidth) && w.Width != workArea.Width) ||
                 (double.IsInfinity(w.MaxHeight) && w.Height != workArea.Height) ||
                 (!double.IsInfinity(w.MaxWidth) && w.Width != w.MaxWidth) ||
                 (!double.IsInfinity(w.MaxHeight) && w.Height != w.MaxHeight))
            {
                // The restore size is saved just before maximizing. A side that is already as
                // large as the work area or larger is saved 20 smaller. Example: on a 1920 by 1040
                // work area, 800 by 600 is saved as is, while 1920 by 1040 is saved as 1900 by
                // 1020.
                _initH = w.Height < workArea.Height ? w.Height : workArea.Height - 20;
                _initW = w.Width < workArea.Width ? w.Width : workArea.Width - 20;
                // The saved position is static like the size, so a restore on any window reads
                // what the most recent maximize stored.
                _initLeft = w.Left;
                _initTop = w.Top;

                // The window moves to the work area's top-left corner; for a non-primary screen
                // that is the origin of the screen's Bounds.
                double newTop = workArea.Top;
                double newLeft = workArea.Left; 

                // A finite MaxWidth or MaxHeight replaces the work area size, so the window
                // maximizes to its Max size while still anchored at the work area corner.
                newWidth = double.IsInfinity(w.MaxWidth) ? workArea.Width : w.MaxWidth;
                newHeight = double.IsInfinity(w.MaxHeight) ? workArea.Height : w.MaxHeight;

                DoMaximize(w, newWidth, newHeight, newTop, newLeft);
            }

            // Restore window
            else
            {
                // Fallback when no size has been saved yet (fields still 0): the work area size
                // minus 50, for example 1870 by 990 on a 1920 by 1040 work area.
                newHeight = _initH > 0 ? _initH : workArea.Height - 50;
                newWidth = _initW > 0 ? _initW : workArea.Width - 50;

                // With location restore, DoNormalize moves back to the saved left and top and may
                // animate. The other path sets size and position at once.
                if (_isRestoreWindowLocation)
                {
                    double newTop = _initTop;
                    double newLeft = _initLeft;
                    DoNormalize(w, newWidth, newHeight, newTop, newLeft);
                }
                else
                {
                    double newTop = w.Top;
                    double newLeft = w.Left;

                    if (!double.IsInfinity(w.Width))
                    {
                        // The restored window is centered horizontally on the mouse. Left is the
                        // work area's Left plus the X from Mouse.GetPosition(null), minus half the
                        // new width. Example: work area Left 0, mouse X 600 and new width 800 give
                        // Left 200, while Top stays unchanged.
                        newLeft = workArea.Left + Mouse.GetPosition(null).X - newWidth / 2;
                    }

                    // Size is set before position here, with no animation and no opacity reset.
                    w.Width = newWidth;
                    w.Height = newHeight;
                    w.Top = newTop;
                    w.Left = newLeft;
                }

                // Set after both paths. In the animated DoNormalize path, the resize is still
                // pending in an animation's Completed handler when this runs.
                w.WindowState = WindowState.Normal;
            }
        }

        /// <summary>
        /// Applies the maximized bounds. It animates when WindowAnimatedMinimize is on and the
        /// cursor's screen Y, read through Windows Forms, is greater than 10. With the cursor in
        /// the top 10 pixels, or with animation off, the bounds and saved opacity are applied at
        /// once.
        /// </summary>
        static void DoMaximize(Window w, double newWidth, double newHeight, double newTop, double newLeft)
        {
            if (GetWindowAnimatedMinimize(w) && System.Windows.Forms.Control.MousePosition.Y > 10)
            {
                // Timeline in 150 ms steps. First the window grows to 1.1 while fading to 0. At
                // 150 ms the new bounds are applied while it is invisible and the scale jumps to
                // 0.8. From 150 to 300 ms it grows to 1 while fading back to the saved opacity.
                TimeSpan durat = TimeSpan.FromMilliseconds(150);

                ScaleTransform scaleTran = new ScaleTransform(1, 1);
                w.RenderTransform = scaleTran;
                w.RenderTransformOrigin = new Point(0.5, 0.5);
                DoubleAnimation anmRoll = new DoubleAnimation()
                {
                    From = 1,
                    To = 1.1,
                    Duration = new Duration(durat)
                };

                DoubleAnimation anmRollFinish = new DoubleAnimation()
                {
                    From = 0.8,
                    To = 1,
                    Duration = new Duration(durat)
                };

                DoubleAnimation opacAnimation = new DoubleAnimation()
                {
                    From = _savedOpacity,
                    To = 0,
                    Duration = new Duration(durat)
                };
                DoubleAnimation opacAnimationBack = new DoubleAnimation()
                {
                    From = 0,
                    To = _savedOpacity,
                    Duration = new Duration(durat)
                };

                // The second scale stage starts from the first stage's Completed event, so it
                // begins at 0.8 rather than at the 1.1 where the first stage ended.
                anmRoll.Completed += new EventHandler((o, e) =>
                {
                    scaleTran.BeginAnimation(ScaleTransform.ScaleXProperty, anmRollFinish);
                    scaleTran.BeginAnimation(ScaleTransform.ScaleYProperty, anmRollFinish);
                });

                // The bounds change only once the window is fully transparent, which hides the
                // jump to the new size. Top and Left are set before Width and Height.
                opacAnimation.Completed += new EventHandler((o, e) =>
                {
                    w.Top = newTop;
                    w.Left = newLeft;
                    w.Width = newWidth;
                    w.Height = newHeight;
                    
                    w.BeginAnimation(Window.OpacityProperty, opacAnimationBack);
                });
                // The last step removes the fade animation and sets Opacity as a local value, so
                // Opacity ends at the saved value with no animation still holding it.
                opacAnimationBack.Completed += new EventHandler((o, e) =>
                {
                    w.BeginAnimation(Window.OpacityProperty, null);
                    w.Opacity = _savedOpacity;
                });
                // Both first-stage animations start together and share a duration, so the resize
                // and the scale jump happen at the same moment.
                w.BeginAnimation(Window.OpacityProperty, opacAnimation);
                scaleTran.BeginAnimation(ScaleTransform.ScaleXProperty, anmRoll);
                scaleTran.BeginAnimation(ScaleTransform.ScaleYProperty, anmRoll);
            }
            else
            {
                // Non-animated path: the same bounds in the same order, and Opacity is set
                // straight to the saved value.
                w.Top = newTop;
                w.Left = newLeft;
                w.Width = newWidth;
                w.Height = newHeight;
                w.Opacity = _savedOpacity;
            }
        }

        /// <summary>
        /// Applies the restored size and position that MaximizingNormalize passes in, animated only
        /// when WindowAnimatedMinimize is on. Unlike DoMaximize there is no cursor check, and the
        /// first stage waits out a BeginTime of 150 ms before it starts.
        /// </summary>
        static void DoNormalize(Window w, double newWidth, double newHeight, double newTop, double newLeft)
        {
            if (GetWindowAnimatedMinimize(w))
            {
                // Timeline: the first stage begins at 150 ms. From 150 to 300 ms the window
                // shrinks to 0.8 and fades from half the saved opacity to 0. At 300 ms the bounds
                // change and the scale jumps to 1.2. From 300 to 450 ms the scale returns to 1 and
                // the window fades back to the saved opacity.
                TimeSpan durat = TimeSpan.FromMilliseconds(150);

                ScaleTransform scaleTran = new ScaleTransform(1, 1);
                w.RenderTransform = scaleTran;
                w.RenderTransformOrigin = new Point(0.5, 0.5);
                DoubleAnimation anmRoll = new DoubleAnimation()
                {
                    From = 1,
                    To = 0.8,
                    Duration = new Duration(durat),
                    BeginTime=durat
                };

                // The restore overshoots past full size, going from 1.2 down to 1, the reverse of
                // DoMaximize's 0.8 up to 1.
                DoubleAnimation anmRollFinish = new DoubleAnimation()
                {
                    From = 1.2,
                    To = 1,
                    Duration = new Duration(durat)
                };

                // This fade starts from half the saved opacity rather than the full value, and
                // shares its BeginTime with the first scale stage.
                DoubleAnimation opacAnimation = new DoubleAnimation()
                {
                    From = _savedOpacity / 2,
                    To = 0,
                    Duration = new Duration(durat),
                    BeginTime=durat
                };
                DoubleAnimation opacAnimationBack = new DoubleAnimation()
                {
                    From = 0,
                    To = _savedOpacity,
                    Duration = new Duration(durat)
                };

                anmRoll.Completed += new EventHandler((o, e) =>
                {
                    scaleTran.BeginAnimation(ScaleTransform.ScaleXProperty, anmRollFinish);
                    scaleTran.BeginAnimation(ScaleTransform.ScaleYProperty, anmRollFinish);
                });

                // Width and Height are applied before Top and Left here, the reverse of
                // DoMaximize. Both happen while the window is transparent.
                opacAnimation.Completed += new EventHandler((o, e) =>
                {
                    w.Width = newWidth;
                    w.Height = newHeight;
                    w.Top = newTop;
                    w.Left = newLeft;

                    w.BeginAnimation(Window.OpacityProperty, opacAnimationBack);
                });
                // As in DoMaximize, the last step clears the animation and sets Opacity locally to
                // the saved value.
                opacAnimationBack.Completed += new EventHandler((o, e) =>
                {
                    w.BeginAnimation(Window.OpacityProperty, null);
                    w.Opacity = _savedOpacity;
                });
                w.BeginAnimation(Window.OpacityProperty, opacAnimation);
                scaleTran.BeginAnimation(ScaleTransform.ScaleXProperty, anmRoll);
                scaleTran.BeginAnimation(ScaleTransform.ScaleYProperty, anmRoll);
            }
            else
            {
                // Non-animated path: the restored bounds and the saved opacity are applied at
                // once.
                w.Width = newWidth;
                w.Height = newHeight;
                w.Top = newTop;
                w.Left = newLeft;
                w.Opacity = _savedOpacity;
            }
        }
        #endregion

        #region Window animation properties
        /// <summary>
        /// The master switch read in Window_Loaded, default true. When false, none of the open,
        /// close, minimize or maximize handling is attached to the window, and only owner centering
        /// runs.
        /// </summary>
        public static readonly DependencyProperty WindowAllowAnimationProperty = DependencyProperty.RegisterAttached("WindowAllowAnimation",
                                                                                                    typeof(bool),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new PropertyMetadata(true));

        /// <summary>
        /// Default true. Read only in AnimationOpenWindow, which still records the window's opacity
        /// when this is false.
        /// </summary>
        public static readonly DependencyProperty WindowAnimatedOpenProperty = DependencyProperty.RegisterAttached("WindowAnimatedOpen",
                                                                                                    typeof(bool),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(true));

        /// <summary>
        /// Default true. CloseWindow uses it to choose between the fade-out close and a close
        /// queued on the dispatcher.
        /// </summary>
        public static readonly DependencyProperty WindowAnimatedCloseProperty = DependencyProperty.RegisterAttached("WindowAnimatedClose",
                                                                                                    typeof(bool),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(true));

        /// <summary>
        /// Default true. Besides minimize, it also gates the restore-from-minimize effect and the
        /// maximize and restore animations in DoMaximize and DoNormalize.
        /// </summary>
        public static readonly DependencyProperty WindowAnimatedMinimizeProperty = DependencyProperty.RegisterAttached("WindowAnimatedMinimize",
                                                                                                    typeof(bool),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(true));

        /// <summary>
        /// Default square corners, CornerRadius 0.
        /// </summary>
        public static readonly DependencyProperty WindowCornerRadiusProperty = DependencyProperty.RegisterAttached("WindowCornerRadius",
                                                                                                    typeof(CornerRadius),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new FrameworkPropertyMetadata(new CornerRadius(0)));

        /// <summary>
        /// Defaults to the shared Brushes.SteelBlue instance, which is frozen.
        /// </summary>
        public static readonly DependencyProperty WindowBorderBrushProperty = DependencyProperty.RegisterAttached("WindowBorderBrush",
                                                                                                    typeof(Brush),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(Brushes.SteelBlue));

        /// <summary>
        /// Default border width of 2 on every side.
        /// </summary>
        public static readonly DependencyProperty WindowBorderThiknessProperty = DependencyProperty.RegisterAttached("WindowBorderThikness",
                                                                                                    typeof(Thickness),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(new Thickness(2)));

        /// <summary>
        /// Like every getter here, it casts the stored value back to its registered type. Calling
        /// it with a null obj throws, so it needs a real element.
        /// </summary>
        public static bool GetWindowAllowAnimation(DependencyObject obj)
        {
            return (bool)(obj).GetValue(WindowAllowAnimationProperty);
        }

        /// <summary>
        /// Like every setter here, it stores a local value on obj, which takes precedence over the
        /// registered default and over style setters.
        /// </summary>
        public static void SetWindowAllowAnimation(DependencyObject obj, bool value)
        {
            obj.SetValue(WindowAllowAnimationProperty, value);
        }

        /// <summary>
        /// AnimationOpenWindow reads this to decide whether to fade and scale the window in.
        /// </summary>
        public static bool GetWindowAnimatedOpen(DependencyObject obj)
        {
            return (bool)(obj).GetValue(WindowAnimatedOpenProperty);
        }

        public static void SetWindowAnimatedOpen(DependencyObject obj, bool value)
        {
            obj.SetValue(WindowAnimatedOpenProperty, value);
        }

        /// <summary>
        /// CloseWindow reads this for every close that no Closing subscriber cancels.
        /// </summary>
        public static bool GetWindowAnimatedClose(DependencyObject obj)
        {
            return (bool)(obj).GetValue(WindowAnimatedCloseProperty);
        }

        public static void SetWindowAnimatedClose(DependencyObject obj, bool value)
        {
            obj.SetValue(WindowAnimatedCloseProperty, value);
        }

        /// <summary>
        /// Read by MinimizeWindow, AnimationNormalizeWindow, DoMaximize and DoNormalize, so turning
        /// it off makes all of them apply their changes immediately.
        /// </summary>
        public static bool GetWindowAnimatedMinimize(DependencyObject obj)
        {
            return (bool)(obj).GetValue(WindowAnimatedMinimizeProperty);
        }

        public static void SetWindowAnimatedMinimize(DependencyObject obj, bool value)
        {
            obj.SetValue(WindowAnimatedMinimizeProperty, value);
        }

        public static CornerRadius GetWindowCornerRadius(DependencyObject obj)
        {
            return (CornerRadius)obj.GetValue(WindowCornerRadiusProperty);
        }

        public static void SetWindowCornerRadius(DependencyObject obj, CornerRadius value)
        {
            obj.SetValue(WindowCornerRadiusProperty, value);
        }

        public static Brush GetWindowBorderBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(WindowBorderBrushProperty);
        }

        public static void SetWindowBorderBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(WindowBorderBrushProperty, value);
        }

        public static Thickness GetWindowBorderThikness(DependencyObject obj)
        {
            return (Thickness)obj.GetValue(WindowBorderThiknessProperty);
        }

        public static void SetWindowBorderThikness(DependencyObject obj, Thickness value)
        {
            obj.SetValue(WindowBorderThiknessProperty, value);
        }

        /// <summary>
        /// An ImageSource with a null default, so an unset value reads back as null from the
        /// getter.
        /// </summary>
        public static readonly DependencyProperty TelvilorImageSourceProperty = DependencyProperty.RegisterAttached("TelvilorImageSource",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        public static ImageSource GetTelvilorImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TelvilorImageSourceProperty);
        }

        public static void SetTelvilorImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TelvilorImageSourceProperty, value);
        }
        #endregion

        #region Title bar
        /// <summary>
        /// Registered with FrameworkPropertyMetadataOptions.Inherits, so a value set on a window
        /// flows down to descendant elements that do not set their own. The default is square
        /// corners.
        /// </summary>
        public static readonly DependencyProperty TitleBarCornerRadiusProperty = DependencyProperty.RegisterAttached(
                                                                                                    "TitleBarCornerRadius",
                                                                                                    typeof(CornerRadius),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new FrameworkPropertyMetadata((CornerRadius)new CornerRadius(0), FrameworkPropertyMetadataOptions.Inherits));

        /// <summary>
        /// A vertical gradient from (0,0) at the top to (0,1) at the bottom, with stops at 0, 0.2,
        /// 0.4 and 1. Static field initializers run in text order, so this must stay above the two
        /// registrations that use it; placed below them, they would receive null as their default.
        /// </summary>
        static LinearGradientBrush _defaultBrush = new LinearGradientBrush(new GradientStopCollection()
                                                                    {
                                                                        new GradientStop(Color.FromRgb(32,113,188), 0),
                                                                        new GradientStop(Color.FromRgb(16,97,172), 0.2),
                                                                        new GradientStop(Color.FromRgb(0,81,156), 0.4),
                                                                        new GradientStop(Color.FromRgb(0,65,140), 1)
                                                                    },
                                                                                                    new Point(0, 0), new Point(0, 1));

        /// <summary>
        /// Background and mouse-over background default to the same brush instance, so an unset
        /// hover background looks the same as the normal one.
        /// </summary>
        public static readonly DependencyProperty TitleBarBackgroundProperty = DependencyProperty.RegisterAttached("TitleBarBackground",
                                                                                                    typeof(Brush),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new FrameworkPropertyMetadata(_defaultBrush));

        public static readonly DependencyProperty TitleBarMouseOverBackgroundProperty = DependencyProperty.RegisterAttached("TitleBarMouseOverBackground",
                                                                                                    typeof(Brush),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new FrameworkPropertyMetadata(_defaultBrush));

        /// <summary>
        /// Defaults to the shared Brushes.MediumBlue instance.
        /// </summary>
        public static readonly DependencyProperty TitleBarForegroundProperty = DependencyProperty.RegisterAttached("TitleBarForeground",
                                                                                                    typeof(Brush),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(Brushes.MediumBlue));

        public static readonly DependencyProperty TitleBarBorderBrushProperty = DependencyProperty.RegisterAttached("TitleBarBorderBrush",
                                                                                                    typeof(Brush),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(Brushes.SteelBlue));

        /// <summary>
        /// Typed as DropShadowEffect rather than Effect, so the typed setter accepts only a drop
        /// shadow. The default null means no effect.
        /// </summary>
        public static readonly DependencyProperty TitleBarEffectProperty = DependencyProperty.RegisterAttached("TitleBarEffect",
                                                                                                    typeof(DropShadowEffect),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        /// <summary>
        /// The default is one SolidColorBrush, created at registration and shared by every element
        /// that does not set its own.
        /// </summary>
        public static readonly DependencyProperty TitleBarButtonBackgroundProperty = DependencyProperty.RegisterAttached("TitleBarButtonBackground",
                                                                                                    typeof(Brush),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(new SolidColorBrush(System.Windows.Media.Color.FromRgb(11, 74, 186))));

        public static readonly DependencyProperty TitleBarButtonMouseOverForegroundProperty = DependencyProperty.RegisterAttached("TitleBarButtonMouseOverForeground",
                                                                                                    typeof(Brush),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new FrameworkPropertyMetadata(Brushes.Aqua));

        /// <summary>
        /// A Style for the title bar buttons with a null default. The registered name uses the
        /// spelling Syle, and the getter and setter names must match it for XAML to find them.
        /// </summary>
        public static readonly DependencyProperty TitleBarButtonSyleProperty = DependencyProperty.RegisterAttached("TitleBarButtonSyle",
                                                                                                    typeof(Style),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        /// <summary>
        /// Numeric defaults are written as double literals (30.0) because a default must match the
        /// registered type double; an int 30 would make registration fail.
        /// </summary>
        public static readonly DependencyProperty TitleBarHeightProperty = DependencyProperty.RegisterAttached("TitleBarHeight",
                                                                                                    typeof(double),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(30.0));

        public static readonly DependencyProperty TitleBarButtonWidthProperty = DependencyProperty.RegisterAttached("TitleBarButtonWidth",
                                                                                                    typeof(double),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(30.0));

        public static readonly DependencyProperty TitleBarButtonHeightProperty = DependencyProperty.RegisterAttached("TitleBarButtonHeight",
                                                                                                    typeof(double),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(30.0));

        /// <summary>
        /// Default button margin of 0 on every side.
        /// </summary>
        public static readonly DependencyProperty TitleBarButtonMarginProperty = DependencyProperty.RegisterAttached("TitleBarButtonMargin",
                                                                                                    typeof(Thickness),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(new Thickness(0)));

        /// <summary>
        /// Button images default to 7 wide and 8 high.
        /// </summary>
        public static readonly DependencyProperty TitleBarButtonImageWidthProperty = DependencyProperty.RegisterAttached("TitleBarButtonImageWidth",
                                                                                                    typeof(double),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(7.0));

        public static readonly DependencyProperty TitleBarButtonImageHeightProperty = DependencyProperty.RegisterAttached("TitleBarButtonImageHeight",
                                                                                                    typeof(double),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(8.0));

        /// <summary>
        /// Each title bar button has a normal and a hover image source, and all of them default to
        /// null.
        /// </summary>
        public static readonly DependencyProperty TitleBarButtonMinimizeImageSourceProperty = DependencyProperty.RegisterAttached("TitleBarButtonMinimizeImageSource",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        public static readonly DependencyProperty TitleBarButtonMinimizeHoverImageSourceProperty = DependencyProperty.RegisterAttached("TitleBarButtonMinimizeHoverImageSource",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        public static readonly DependencyProperty TitleBarButtonCloseImageSourceProperty = DependencyProperty.RegisterAttached("TitleBarButtonCloseImageSource",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        public static readonly DependencyProperty TitleBarButtonCloseHoverImageSourceProperty = DependencyProperty.RegisterAttached("TitleBarButtonCloseHoverImageSource",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        public static readonly DependencyProperty TitleBarButtonMaximizeImageSourceProperty = DependencyProperty.RegisterAttached("TitleBarButtonMaximizeImageSource",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        public static readonly DependencyProperty TitleBarButtonMaximizeHoverImageSourceProperty = DependencyProperty.RegisterAttached("TitleBarButtonMaximizeHoverImageSource",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        public static readonly DependencyProperty TitleBarButtonRestoreImageSourceProperty = DependencyProperty.RegisterAttached("TitleBarButtonRestoreImageSource",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        public static readonly DependencyProperty TitleBarButtonRestoreHoverImageSourceProperty = DependencyProperty.RegisterAttached("TitleBarButtonRestoreHoverImageSource",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));

        /// <summary>
        /// Title text defaults to size 20.0. The Arial FontFamily below is a single instance shared
        /// by every element that does not set its own.
        /// </summary>
        public static readonly DependencyProperty TitleBarFontSizeProperty = DependencyProperty.RegisterAttached("TitleBarFontSize",
                                                                                                    typeof(double),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(20.0));

        public static readonly DependencyProperty TitleBarFontFamilyProperty = DependencyProperty.RegisterAttached("TitleBarFontFamily",
                                                                                                    typeof(FontFamily),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(new FontFamily("Arial")));

        /// <summary>
        /// Default false.
        /// </summary>
        public static readonly DependencyProperty TitleBarShadowProperty = DependencyProperty.RegisterAttached("TitleBarShadow",
                                                                                                    typeof(bool),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(false));

        /// <summary>
        /// Filled from the window's Icon in Window_Loaded when it is still null and
        /// WindowAllowAnimation is on; otherwise it stays null unless set.
        /// </summary>
        public static readonly DependencyProperty TitleBarImageProperty = DependencyProperty.RegisterAttached("TitleBarImage",
                                                                                                    typeof(ImageSource),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new UIPropertyMetadata(null));



        /// <summary>
        /// Reads the inherited value, so an element inside the window gets the window's corner
        /// radius unless it, or a nearer ancestor, sets one.
        /// </summary>
        public static CornerRadius GetTitleBarCornerRadius(DependencyObject obj)
        {
            return (CornerRadius)obj.GetValue(TitleBarCornerRadiusProperty);
        }

        public static void SetTitleBarCornerRadius(DependencyObject obj, CornerRadius value)
        {
            obj.SetValue(TitleBarCornerRadiusProperty, value);
        }

        public static Brush GetTitleBarBackground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TitleBarBackgroundProperty);
        }

        public static void SetTitleBarBackground(DependencyObject obj, Brush value)
        {
            obj.SetValue(TitleBarBackgroundProperty, value);
        }

        public static Brush GetTitleBarMouseOverBackground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TitleBarMouseOverBackgroundProperty);
        }

        public static void SetTitleBarMouseOverBackground(DependencyObject obj, Brush value)
        {
            obj.SetValue(TitleBarMouseOverBackgroundProperty, value);
        }

        public static Brush GetTitleBarForeground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TitleBarForegroundProperty);
        }

        public static void SetTitleBarForeground(DependencyObject obj, Brush value)
        {
            obj.SetValue(TitleBarForegroundProperty, value);
        }

        public static Brush GetTitleBarBorderBrush(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TitleBarBorderBrushProperty);
        }

        public static void SetTitleBarBorderBrush(DependencyObject obj, Brush value)
        {
            obj.SetValue(TitleBarBorderBrushProperty, value);
        }

        /// <summary>
        /// Returns null when no effect has been set.
        /// </summary>
        public static DropShadowEffect GetTitleBarEffect(DependencyObject obj)
        {
            return (DropShadowEffect)obj.GetValue(TitleBarEffectProperty);
        }

        public static void SetTitleBarEffect(DependencyObject obj, DropShadowEffect value)
        {
            obj.SetValue(TitleBarEffectProperty, value);
        }

        public static Brush GetTitleBarButtonBackground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TitleBarButtonBackgroundProperty);
        }

        public static void SetTitleBarButtonBackground(DependencyObject obj, Brush value)
        {
            obj.SetValue(TitleBarButtonBackgroundProperty, value);
        }

        public static Brush GetTitleBarButtonMouseOverForeground(DependencyObject obj)
        {
            return (Brush)obj.GetValue(TitleBarButtonMouseOverForegroundProperty);
        }

        public static void SetTitleBarButtonMouseOverForeground(DependencyObject obj, Brush value)
        {
            obj.SetValue(TitleBarButtonMouseOverForegroundProperty, value);
        }

        public static Style GetTitleBarButtonSyle(DependencyObject obj)
        {
            return (Style)obj.GetValue(TitleBarButtonSyleProperty);
        }

        public static void SetTitleBarButtonSyle(DependencyObject obj, Style value)
        {
            obj.SetValue(TitleBarButtonSyleProperty, value);
        }

        /// <summary>
        /// Title bar height, 30 unless set.
        /// </summary>
        public static double GetTitleBarHeight(DependencyObject obj)
        {
            return (double)obj.GetValue(TitleBarHeightProperty);
        }

        public static void SetTitleBarHeight(DependencyObject obj, double value)
        {
            obj.SetValue(TitleBarHeightProperty, value);
        }

        public static double GetTitleBarButtonWidth(DependencyObject obj)
        {
            return (double)obj.GetValue(TitleBarButtonWidthProperty);
        }

        public static void SetTitleBarButtonWidth(DependencyObject obj, double value)
        {
            obj.SetValue(TitleBarButtonWidthProperty, value);
        }

        public static double GetTitleBarButtonHeight(DependencyObject obj)
        {
            return (double)obj.GetValue(TitleBarButtonHeightProperty);
        }

        public static void SetTitleBarButtonHeight(DependencyObject obj, double value)
        {
            obj.SetValue(TitleBarButtonHeightProperty, value);
        }

        public static Thickness GetTitleBarButtonMargin(DependencyObject obj)
        {
            return (Thickness)obj.GetValue(TitleBarButtonMarginProperty);
        }

        public static void SetTitleBarButtonMargin(DependencyObject obj, Thickness value)
        {
            obj.SetValue(TitleBarButtonMarginProperty, value);
        }

        public static double GetTitleBarButtonImageWidth(DependencyObject obj)
        {
            return (double)obj.GetValue(TitleBarButtonImageWidthProperty);
        }

        public static void SetTitleBarButtonImageWidth(DependencyObject obj, double value)
        {
            obj.SetValue(TitleBarButtonImageWidthProperty, value);
        }

        public static double GetTitleBarButtonImageHeight(DependencyObject obj)
        {
            return (double)obj.GetValue(TitleBarButtonImageHeightProperty);
        }

        public static void SetTitleBarButtonImageHeight(DependencyObject obj, double value)
        {
            obj.SetValue(TitleBarButtonImageHeightProperty, value);
        }

        public static ImageSource GetTitleBarButtonMinimizeImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TitleBarButtonMinimizeImageSourceProperty);
        }

        public static void SetTitleBarButtonMinimizeImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TitleBarButtonMinimizeImageSourceProperty, value);
        }

        public static ImageSource GetTitleBarButtonMinimizeHoverImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TitleBarButtonMinimizeHoverImageSourceProperty);
        }

        public static void SetTitleBarButtonMinimizeHoverImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TitleBarButtonMinimizeHoverImageSourceProperty, value);
        }

        public static ImageSource GetTitleBarButtonCloseImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TitleBarButtonCloseImageSourceProperty);
        }

        public static void SetTitleBarButtonCloseImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TitleBarButtonCloseImageSourceProperty, value);
        }

        public static ImageSource GetTitleBarButtonCloseHoverImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TitleBarButtonCloseHoverImageSourceProperty);
        }

        public static void SetTitleBarButtonCloseHoverImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TitleBarButtonCloseHoverImageSourceProperty, value);
        }

        public static ImageSource GetTitleBarButtonMaximizeImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TitleBarButtonMaximizeImageSourceProperty);
        }

        public static void SetTitleBarButtonMaximizeImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TitleBarButtonMaximizeImageSourceProperty, value);
        }

        public static ImageSource GetTitleBarButtonMaximizeHoverImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TitleBarButtonMaximizeHoverImageSourceProperty);
        }

        public static void SetTitleBarButtonMaximizeHoverImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TitleBarButtonMaximizeHoverImageSourceProperty, value);
        }

        public static ImageSource GetTitleBarButtonRestoreImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TitleBarButtonRestoreImageSourceProperty);
        }

        public static void SetTitleBarButtonRestoreImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TitleBarButtonRestoreImageSourceProperty, value);
        }

        public static ImageSource GetTitleBarButtonRestoreHoverImageSource(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TitleBarButtonRestoreHoverImageSourceProperty);
        }

        public static void SetTitleBarButtonRestoreHoverImageSource(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TitleBarButtonRestoreHoverImageSourceProperty, value);
        }

        public static double GetTitleBarFontSize(DependencyObject obj)
        {
            return (double)obj.GetValue(TitleBarFontSizeProperty);
        }

        public static void SetTitleBarFontSize(DependencyObject obj, double value)
        {
            obj.SetValue(TitleBarFontSizeProperty, value);
        }

        public static FontFamily GetTitleBarFontFamily(DependencyObject obj)
        {
            return (FontFamily)obj.GetValue(TitleBarFontFamilyProperty);
        }

        public static void SetTitleBarFontFamily(DependencyObject obj, FontFamily value)
        {
            obj.SetValue(TitleBarFontFamilyProperty, value);
        }

        public static bool GetTitleBarShadow(DependencyObject obj)
        {
            return (bool)obj.GetValue(TitleBarShadowProperty);
        }

        public static void SetTitleBarShadow(DependencyObject obj, bool value)
        {
            obj.SetValue(TitleBarShadowProperty, value);
        }

        /// <summary>
        /// Window_Loaded calls this on the window to decide whether to copy its Icon.
        /// </summary>
        public static ImageSource GetTitleBarImage(DependencyObject obj)
        {
            return (ImageSource)obj.GetValue(TitleBarImageProperty);
        }

        /// <summary>
        /// Also called from Window_Loaded with the window's Icon, which can itself be null.
        /// </summary>
        public static void SetTitleBarImage(DependencyObject obj, ImageSource value)
        {
            obj.SetValue(TitleBarImageProperty, value);
        }

        /// <summary>
        /// Default true. Registered with plain PropertyMetadata and no inheritance, so it must be
        /// set on the element whose value is read.
        /// </summary>
        public static readonly DependencyProperty MinimizeMaximizeButtonsVisibleProperty = DependencyProperty.RegisterAttached("MinimizeMaximizeButtonsVisible",
                                                                                                    typeof(bool),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new PropertyMetadata(true));

        /// <summary>
        /// Default true. It is stored separately from MinimizeMaximizeButtonsVisible, so setting
        /// one leaves the other unchanged.
        /// </summary>
        public static readonly DependencyProperty MinimizeButtonVisibleProperty = DependencyProperty.RegisterAttached("MinimizeButtonVisible",
                                                                                                    typeof(bool),
                                                                                                    typeof(WindowDictionaryProperties),
                                                                                                    new PropertyMetadata(true));

        
        /// <summary>
        /// Casts the stored value to bool; the default true comes back when nothing has been set.
        /// </summary>
        public static bool GetMinimizeMaximizeButtonsVisible(DependencyObject obj)
        {
            return (bool)(obj).GetValue(MinimizeMaximizeButtonsVisibleProperty);
        }

        public static void SetMinimizeMaximizeButtonsVisible(DependencyObject obj, bool value)
        {
            obj.SetValue(MinimizeMaximizeButtonsVisibleProperty, value);
        }

        public static bool GetMinimizeButtonVisible(DependencyObject obj)
        {
            return (bool)(obj).GetValue(MinimizeButtonVisibleProperty);
        }

        public static void SetMinimizeButtonVisible(DependencyObject obj, bool value)
        {
            obj.SetValue(MinimizeButtonVisibleProperty, value);
        }

        #endregion

    }
}
