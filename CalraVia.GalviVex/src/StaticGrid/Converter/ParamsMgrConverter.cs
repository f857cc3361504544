using System;
using System.ComponentModel;
using System.Globalization;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.StaticGrid.Converter
{
    /// <summary>
    /// Converts the value of an entity, for the grid, between what is stored and what is shown:
    /// a list value and its item's text, a plugin value and its editor's description, the state of
    /// the scenario (a resource key) and its text.
    /// </summary>
    internal class ParamsMgrConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            ModelEntity ntt = context == null ? null : context.Instance as ModelEntity;
            string text = value as string;
            if (text == null)
                return base.ConvertFrom(context, culture, value);
            ListItem item = ntt == null ? null : ntt.List.Find(i => i.Text == text);
            return item != null ? item.Value : text;
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            ModelEntity ntt = context == null ? null : context.Instance as ModelEntity;
            string text = value as string;
            if (destinationType != typeof(string) || ntt == null || text == null)
                return base.ConvertTo(context, culture, value, destinationType);
            if (ntt.Type == ModelEntityType.Plugin)
                return string.IsNullOrEmpty(ntt.PluginDescription) ? text : ntt.PluginDescription;
            if (ntt.Type == ModelEntityType.EditorScenari)
                return Localize.GetString(text);
            ListItem item = ntt.List.Find(i => i.Value == text);
            return item != null ? item.Text : text;
        }
    }
}
