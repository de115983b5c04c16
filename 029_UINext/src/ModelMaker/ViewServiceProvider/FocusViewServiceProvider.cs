/*
 * Runs a focus view's intro animations once: it finds the FocusView under the container, looks up
 * three storyboards in its grid's resources, aims the fades at grid children, starts all three,
 * then sets the caller's flag so later calls return at once.
 */
using System.Windows.Controls;
using System.Windows.Media.Animation;
using UINext.Helpers;
using UINext.Views;

namespace ModelMaker.ViewServiceProvider
{
    public class FocusViewServiceProvider
    {
        public void TrySetupGridChildrenStoryboards(System.Windows.UIElement container, ref bool ranIntroAnimations)
        {
            if (ranIntroAnimations) return;
            FocusView focusView = (FocusView)((System.Windows.FrameworkElement)container).TryFindVisualChild<FocusView>(true);
            Grid grid = focusView.MainGrid;
            Storyboard fadeIn = (Storyboard)grid.FindResource("FadeInNodes");
            Storyboard fadeInExtra = (Storyboard)grid.FindResource("FadeInExtras");
            Storyboard zoomIn = (Storyboard)grid.FindResource("ZoomIn");

            // Children are taken by position, so the grid needs at least three.
            Storyboard.SetTarget(fadeIn, grid.Children[2]);
            Storyboard.SetTarget(fadeInExtra, grid.Children[0]);
            Storyboard.SetTarget(fadeInExtra, grid.Children[1]);

            fadeIn.Begin();
            fadeInExtra.Begin();
            zoomIn.Begin();
            ranIntroAnimations = true;
        }
    }
}
