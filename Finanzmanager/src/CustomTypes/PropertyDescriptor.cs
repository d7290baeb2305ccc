/*
 * Wraps an existing property descriptor so that a property can show a different display name and
 * category, while every other member forwards to the wrapped descriptor. PropertyTypeConverter
 * creates these wrappers to put translated labels into the property list it returns. Reading,
 * writing, resetting, change notification and child properties all go through the parent, so they
 * behave exactly as for the original property.
 */
using System;
using System.ComponentModel;

namespace Finanzmanager.CustomTypes
{
    public class PropertyDescriptor : System.ComponentModel.PropertyDescriptor
    {
        /// <summary>
        /// The base(parent) call takes over the parent's name and attributes; the parent is also
        /// kept because the overrides below delegate to it.
        /// </summary>
        public PropertyDescriptor(System.ComponentModel.PropertyDescriptor parent, string displayName, string categoryName) : base(parent)
        {
            this.DisplayName = displayName;
            this.Category = categoryName;
            this.Parent = parent;
        }

        private System.ComponentModel.PropertyDescriptor Parent { get; }

        /// <summary>
        /// Fixed at construction; these given strings replace the category and display name the
        /// base class would take from attributes.
        /// </summary>
        public override string Category { get; }

        public override string DisplayName { get; }

        public override bool SupportsChangeEvents => this.Parent.SupportsChangeEvents;

        public override Type PropertyType => this.Parent.PropertyType;

        public override TypeConverter Converter => this.Parent.Converter;

        public override Type ComponentType => this.Parent.ComponentType;

        public override string Description => this.Parent.Description;

        public override string Name => this.Parent.Name;

        public override bool IsReadOnly => this.Parent.IsReadOnly;

        public override bool CanResetValue(object component)
        {
            return this.Parent.CanResetValue(component);
        }


        public override void ResetValue(object component)
        {
            this.Parent.ResetValue(component);
        }




        public override bool ShouldSerializeValue(object component)
        {
            return this.Parent.ShouldSerializeValue(component);
        }

        public override void SetValue(object component, object value)
        {
            this.Parent.SetValue(component, value);
        }

        public override object GetValue(object component)
        {
            return this.Parent.GetValue(component);
        }

        public override void RemoveValueChanged(object component, EventHandler handler)
        {
            this.Parent.RemoveValueChanged(component, handler);
        }

        public override void AddValueChanged(object component, EventHandler handler)
        {
            this.Parent.AddValueChanged(component, handler);
        }

        public override PropertyDescriptorCollection GetChildProperties(object instance, Attribute[] filter)
        {
            return this.Parent.GetChildProperties(instance, filter);
        }
    }
}
