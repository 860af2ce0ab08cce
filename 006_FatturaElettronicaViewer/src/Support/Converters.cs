/*
 * Holds the helpers that the XAML bindings use to turn view-model values into display values. The
 * two converters are one-way: they map an icon name to a glyph and an enum value to its label, and
 * both throw on ConvertBack. BrowserHtml works through an attached property instead, because a
 * WebBrowser has no bindable content: each time the bound string changes, its callback pushes the
 * text into the browser.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace FatturaElettronicaViewer.Support
{
    /// <summary>
    /// Shows an icon name used by the view models (FontAwesome kind names) as a plain glyph.
    /// </summary>
    public class IconaConverter : IValueConverter
    {
        /// <summary>
        /// Static, so every converter instance shares one read-only table; a name that is not a key
        /// gets no glyph.
        /// </summary>
        private static readonly Dictionary<string, string> _glifi = new Dictionary<string, string>
        {
            { "EyeRegular", "\U0001F441" },
            { "EditRegular", "\u270E" },
            { "CloudUploadAltSolid", "\u2191" },
            { "CloudDownloadAltSolid", "\u2193" },
            { "ChevronDownSolid", "\u25BC" },
            { "ChevronUpSolid", "\u25B2" }
        };

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string glifo;
            // A null value and an unknown name both give an empty string, so the bound element
            // shows nothing rather than the raw name.
            return value != null && _glifi.TryGetValue(value.ToString(), out glifo) ? glifo : string.Empty;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Only one-way bindings may use this converter, since any write back from the target
            // throws.
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// Shows an enum value by its [Display(Name)] label, or by its name when it has none.
    /// </summary>
    public class EnumDisplayConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
            {
                return string.Empty;
            }
            // The field is looked up by the value's name. A value with no field of that name, such
            // as a combination of flags, gives null and falls through to ToString.
            var campo = value.GetType().GetField(value.ToString());
            // A member declared with [Display(Name = "X")] shows X; a member without the attribute
            // shows its own name.
            var display = campo == null ? null : (DisplayAttribute)Attribute.GetCustomAttribute(campo, typeof(DisplayAttribute));
            return display != null ? display.Name : value.ToString();
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// Attached property that shows an HTML text in a WebBrowser, which has no bindable content.
    /// </summary>
    public static class BrowserHtml
    {
        /// <summary>
        /// The callback runs on each change of the value, and it casts the target to WebBrowser, so
        /// attaching the property to any other element throws.
        /// </summary>
        public static readonly DependencyProperty HtmlProperty = DependencyProperty.RegisterAttached(
            "Html", typeof(string), typeof(BrowserHtml), new PropertyMetadata(null, (d, e) =>
            {
                // A null or empty string becomes an empty HTML document, so the browser always
                // gets a page and drops the one it showed before.
                var html = e.NewValue as string;
                ((WebBrowser)d).NavigateToString(string.IsNullOrEmpty(html) ? "<html></html>" : html);
            }));

        /// <summary>
        /// GetHtml and SetHtml are the accessors that let XAML set the attached property.
        /// </summary>
        public static string GetHtml(DependencyObject d)
        {
            return (string)d.GetValue(HtmlProperty);
        }

        public static void SetHtml(DependencyObject d, string value)
        {
            d.SetValue(HtmlProperty, value);
        }
    }
}
