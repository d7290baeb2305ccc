/*
 * Expandable converter that returns an object's properties sorted by PositionAttribute and, where
 * the object exposes a public lngDict dictionary, relabels them through the custom
 * PropertyDescriptor with translated display names and categories.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Finanzmanager.CustomTypes;

namespace Finanzmanager.CustomTypes
{
    public class PropertyTypeConverter : ExpandableObjectConverter
    {
        public override PropertyDescriptorCollection GetProperties(ITypeDescriptorContext context, object value, Attribute[] attributes)
        {

            PropertyDescriptorCollection baseProperties = base.GetProperties(context, value, attributes);
            System.Collections.Generic.List<System.ComponentModel.PropertyDescriptor> properties = new CustomTypes.List<System.ComponentModel.PropertyDescriptor>();

            System.Collections.Generic.Dictionary<string, string> lngDict = null;

            // Without such a property lngDict stays null and every descriptor passes through
            // unchanged.
            System.Reflection.PropertyInfo piLngDict = value.GetType().GetProperty("lngDict", System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance);
            if (piLngDict != null)
                lngDict = (System.Collections.Generic.Dictionary<string, string>)piLngDict.GetValue(value, null);

            // Each later OrderBy re-sorts everything stably, so the order is GroupPosition, then
            // Number, then Priority, with 0 when the attribute is missing; e.g. A (group 1, number
            // 2), B (group 0, number 5) and unmarked C come out as C, B, A.
            foreach (System.ComponentModel.PropertyDescriptor lPropDescr in baseProperties.Cast<System.ComponentModel.PropertyDescriptor>().OrderBy(lPropertyDescriptor => lPropertyDescriptor.Attributes[typeof(CustomTypes.PositionAttribute)] != null ? ((CustomTypes.PositionAttribute)lPropertyDescriptor.Attributes[typeof(CustomTypes.PositionAttribute)]).Priority : 0).OrderBy(lPropertyDescriptor => lPropertyDescriptor.Attributes[typeof(CustomTypes.PositionAttribute)] != null ? ((CustomTypes.PositionAttribute)lPropertyDescriptor.Attributes[typeof(CustomTypes.PositionAttribute)]).Number : 0).OrderBy(lPropertyDescriptor => lPropertyDescriptor.Attributes[typeof(CustomTypes.PositionAttribute)] != null ? ((CustomTypes.PositionAttribute)lPropertyDescriptor.Attributes[typeof(CustomTypes.PositionAttribute)]).GroupPosition : 0))
            {
                // The descriptor is wrapped only when both its display name and its category are
                // keys.
                if (lngDict != null && lngDict.Keys.Contains(lPropDescr.DisplayName) && lngDict.Keys.Contains(lPropDescr.Category))
                    properties.Add(new CustomTypes.PropertyDescriptor(lPropDescr, lngDict[lPropDescr.DisplayName], lngDict[lPropDescr.Category]));
                else
                    properties.Add(lPropDescr);
            }

            // The true argument makes the returned collection read-only.
            return new PropertyDescriptorCollection(properties.ToArray(), true);
        }
    }
}
