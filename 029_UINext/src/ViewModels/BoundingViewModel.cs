/*
 * Holds the position, scale and rendered size of an element shown in a view, and keeps two
 * connection points at its left and right edges at half its height. Setting X, Y, RenderedWidth or
 * RenderedHeight stores the value with change notification and then recomputes both anchors, so
 * the anchors follow moves and resizes. Changes to scale do not touch the anchors.
 */
using GalaSoft.MvvmLight;
using System.Windows;
using UINext.Views;

namespace UINext.ViewModels
{
    public class BoundingViewModel : ViewModelBase, IBoundingObject
    {
        double x;
        public virtual double X
        {
            get { return x; }
            set
            {
                Set(ref x, value);
                UpdateAnchors();
            }
        }

        double y;
        public virtual double Y
        {
            get { return y; }
            set
            {
                Set(ref y, value);
                UpdateAnchors();
            }
        }

        double scaleX = 1;
        public virtual double ScaleX
        {
            get { return scaleX; }
            set { Set(ref scaleX, value); }
        }

        double scaleY = 1;
        public virtual double ScaleY
        {
            get { return scaleY; }
            set { Set(ref scaleY, value); }
        }

        /// <summary>
        /// Write-only shortcut that sets both scale factors at once. It writes the fields directly,
        /// so both change notifications are raised even when the value is unchanged.
        /// </summary>
        public double Scale
        {
            set
            {
                scaleX = value;
                scaleY = value;
                RaisePropertyChanged(nameof(ScaleX));
                RaisePropertyChanged(nameof(ScaleY));
            }
        }

        double renderedWidth;
        public virtual double RenderedWidth
        {
            get { return renderedWidth; }
            set
            {
                Set(ref renderedWidth, value);
                UpdateAnchors();
            }
        }

        double renderedHeight;
        public virtual double RenderedHeight
        {
            get { return renderedHeight; }
            set
            {
                Set(ref renderedHeight, value);
                UpdateAnchors();
            }
        }

        Point leftAnchor;
        public Point LeftAnchor
        {
            get { return leftAnchor; }
            set { Set(ref leftAnchor, value); }
        }

        Point rightAnchor;
        public Point RightAnchor
        {
            get { return rightAnchor; }
            set { Set(ref rightAnchor, value); }
        }

        /// <summary>
        /// ScaleX and ScaleY are not used here. For example, with X=10, Y=20, RenderedWidth=100 and
        /// RenderedHeight=40, LeftAnchor is (10,40) and RightAnchor is (110,40).
        /// </summary>
        public void UpdateAnchors()
        {
            // while the current implementation is that anchors are on the mid left and right hand side, they could just as easily be stored on the group nodes themselves so as to be draggable for them.
            LeftAnchor = new Point(X, Y + RenderedHeight * 0.5);
            RightAnchor = new Point(X + RenderedWidth, Y + RenderedHeight * 0.5);
        }
    }
}
