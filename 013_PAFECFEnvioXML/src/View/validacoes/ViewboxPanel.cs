namespace PAFECF_EnvioXML.View.validacoes
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;

    public class ViewboxPanel : Panel
    {
        double scale;

        /// <summary>
        /// Each child is measured with unlimited space to get its natural height, and the heights
        /// are summed so the whole stack fits availableSize.Height.
        /// </summary>
        protected override Size MeasureOverride(Size availableSize)
        {
            double dim = 0;

            Size size = new Size(double.PositiveInfinity,
                                 double.PositiveInfinity);

            foreach (UIElement child in Children)
            {
                child.Measure(size);
                dim += child.DesiredSize.Height;
            }

            // An unbounded height (a vertical stack, a scroll viewer) takes the children's own height.
            if (double.IsInfinity(availableSize.Height)) availableSize.Height = dim;

            // calculate scale based on out Actual Vs Height of needed area
            scale = availableSize.Height / dim;

            // don't return infinite though
            return availableSize;
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            // make sure we are scaled based on our scaled content
            Transform trans = new ScaleTransform(scale, scale);
            double pos = 0;

            foreach (UIElement child in Children)
            {
                child.RenderTransform = trans;
                // Each child is placed at its scaled offset, with a width divided by the scale so
                // that, after the ScaleTransform, it fills finalSize.Width.
                child.Arrange(new Rect(new Point(0, scale * pos),
                                        new Size(finalSize.Width / scale,
                                        child.DesiredSize.Height)));

                pos += child.DesiredSize.Height;
            }

            return finalSize;
        }
    }
}
