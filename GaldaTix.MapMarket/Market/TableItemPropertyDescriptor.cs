/*
 * Wraps an existing PropertyDescriptor and passes value access, reset, serialization and type
 * queries straight to it. The only behaviour it changes is Name, which returns the display name,
 * so any code that identifies the property by name sees the display name instead of the member
 * name.
 */
using System;
using System.ComponentModel;

namespace GaldaTix.MapMarket.Market
{
	internal class TableItemPropertyDescriptor : PropertyDescriptor
	{
		public TableItemPropertyDescriptor(PropertyDescriptor property)
			: base(property)
		{
			this.property = property;
		}

		/// <summary>
		/// Because Name returns DisplayName, two wrapped properties with the same display name
		/// report the same Name.
		/// </summary>
		public override string Name
		{
			get { return DisplayName; }
		}

		public override bool CanResetValue(object component)
		{
			return property.CanResetValue(component);
		}

		public override Type ComponentType
		{
			get { return property.ComponentType; }
		}

		public override object GetValue(object component)
		{
			return property.GetValue(component);
		}

		public override bool IsReadOnly
		{
			get { return property.IsReadOnly; }
		}

		public override Type PropertyType
		{
			get { return property.PropertyType; }
		}

		public override void ResetValue(object component)
		{
			property.ResetValue(component);
		}

		public override void SetValue(object component, object value)
		{
			property.SetValue(component, value);
		}

		public override bool ShouldSerializeValue(object component)
		{
			return property.ShouldSerializeValue(component);
		}

		#region Private Fields

		private readonly PropertyDescriptor property;

		#endregion
	}
}
