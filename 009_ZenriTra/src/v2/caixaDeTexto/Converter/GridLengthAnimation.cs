/*
 * Animates a GridLength property, such as a grid column width, by interpolating linearly between
 * the numbers in From and To as the clock advances. It ignores the origin and destination values
 * WPF passes in, so both ends must be set on the animation itself.
 */
using System;
using System.Windows;
using System.Windows.Media.Animation;

namespace ZenriTra.v2.caixaDeTexto.Converter
{
    public class GridLengthAnimation : AnimationTimeline
    {
        public static readonly DependencyProperty FromProperty =
            DependencyProperty.Register("From", typeof(GridLength), typeof(GridLengthAnimation));

        public static readonly DependencyProperty ToProperty =
            DependencyProperty.Register("To", typeof(GridLength), typeof(GridLengthAnimation));

        public GridLengthAnimation()
        {
        }

        public GridLength From
        {
            get => (GridLength)GetValue(FromProperty);
            set => SetValue(FromProperty, value);
        }

        public GridLength To
        {
            get => (GridLength)GetValue(ToProperty);
            set => SetValue(ToProperty, value);
        }

        public override Type TargetPropertyType => typeof(GridLength);

        protected override Freezable CreateInstanceCore()
        {
            return new GridLengthAnimation();
        }

        /// <summary>
        /// Both branches compute From + progress × (To − From). With From 200, To 50 and progress
        /// 0.25, the first gives 0.75 × 150 + 50 = 162.5. The unit comes from To alone: star if To
        /// is star, otherwise pixel, so an Auto target is animated as pixels.
        /// </summary>
        public override object GetCurrentValue(object defaultOriginValue,
            object defaultDestinationValue, AnimationClock animationClock)
        {
            var fromValue = From.Value;
            var toValue = To.Value;

            if (fromValue > toValue)
            {
                return new GridLength((1 - animationClock.CurrentProgress.Value) * (fromValue - toValue) + toValue,
                    To.IsStar ? GridUnitType.Star : GridUnitType.Pixel);
            }
            else
            {
                return new GridLength((animationClock.CurrentProgress.Value) * (toValue - fromValue) + fromValue,
                    To.IsStar ? GridUnitType.Star : GridUnitType.Pixel);
            }
        }
    }
}
