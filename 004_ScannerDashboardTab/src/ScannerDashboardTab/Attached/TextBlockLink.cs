/*
 * Adds two attached properties, Text and IsLink, that rebuild a TextBlock's inlines as either
 * plain text or the same text inside a Hyperlink. Each change callback reads the other property's
 * current value from the element. Because of this, the two can be set in either order and the
 * result reflects both.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace ScannerDashboardTab.Attached
{
    public class TextBlockLink
    {      
		/// <summary>
		/// Defaults to null; every change calls Text_Changed, which renders only on TextBlock
		/// targets.
		/// </summary>
		public static readonly DependencyProperty TextProperty = DependencyProperty.RegisterAttached("Text", typeof(string), typeof(TextBlockLink), new FrameworkPropertyMetadata(null, new PropertyChangedCallback(Text_Changed)));

		/// <summary>
		/// Defaults to false, so text set without IsLink renders as plain text.
		/// </summary>
		public static readonly DependencyProperty IsLinkProperty = DependencyProperty.RegisterAttached("IsLink", typeof(bool), typeof(TextBlockLink), new FrameworkPropertyMetadata(false, new PropertyChangedCallback(IsLink_Changed)));

        /// <summary>
        /// These accessors throw ArgumentNullException for a null element before reading or writing
        /// the value.
        /// </summary>
        public static string GetText(DependencyObject element)
        {
            if (element == null)
                throw new ArgumentNullException("element");

            return Conversions.ToString(element.GetValue(TextProperty));
        }

        public static void SetText(DependencyObject element, string value)
        {
            if (element == null)
                throw new ArgumentNullException("element");

            element.SetValue(TextProperty, value);
        }


        public static bool GetIsLink(DependencyObject element)
        {
            if (element == null)
                throw new ArgumentNullException("element");

            return Conversions.ToBoolean(element.GetValue(IsLinkProperty));
        }

        public static void SetIsLink(DependencyObject element, bool value)
        {
            if (element == null)
                throw new ArgumentNullException("element");

            element.SetValue(IsLinkProperty, value);
        }

        private static void IsLink_Changed(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // On elements that are not a TextBlock, the cast gives null and the value is stored
            // without anything being rendered.
            TextBlock TheTextBlock = d as TextBlock;

            bool IsLink = Conversions.ToBoolean(e.NewValue);
            if (TheTextBlock != null)
            {
                string TheText = Conversions.ToString(TheTextBlock.GetValue(TextProperty));

                UpdateInlines(TheTextBlock, TheText, IsLink);
            }
        }

        private static void Text_Changed(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            TextBlock TheTextBlock = d as TextBlock;
            string TheText = Conversions.ToString(e.NewValue);
            if (TheTextBlock != null)
            {
                bool IsLink = Conversions.ToBoolean(TheTextBlock.GetValue(IsLinkProperty));
                UpdateInlines(TheTextBlock, TheText, IsLink);
            }
        }

        /// <summary>
        /// Existing inlines are always cleared first. Null, empty or whitespace-only text therefore
        /// leaves the TextBlock empty, not holding an empty link.
        /// </summary>
        private static void UpdateInlines(TextBlock TheTextBlock, string TheText, bool IsLink)
        {
            TheTextBlock.Inlines.Clear();

            if (!string.IsNullOrWhiteSpace(TheText))
            {
                if (!IsLink)
                    TheTextBlock.Inlines.Add(TheText);
                else
                {
                    // The text is wrapped in a Run inside a Hyperlink. No NavigateUri is set here,
                    // so any navigation has to be handled elsewhere.
                    var ALink = new Hyperlink(new Run(TheText));
                    TheTextBlock.Inlines.Add(ALink);
                }
            }
        }
    }
}
