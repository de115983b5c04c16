// Stand-in for Microsoft.VisualStudio.DesignTools.Extensibility (the Visual Studio XAML designer's
// extensibility API), written from 028's calls: a plain in-memory model of the selected control's
// properties, context menus and attribute tables. Visual Studio, which drives these, is not rebuilt.
using System;
using System.Collections.Generic;

namespace Microsoft.VisualStudio.DesignTools.Extensibility
{
	/// <summary>
	/// The designer's editing context; Disposing is raised when it is disposed.
	/// </summary>
	public class EditingContext : IDisposable
	{
		public event EventHandler Disposing;

		public void Dispose()
		{
			Disposing?.Invoke(this, EventArgs.Empty);
		}
	}

	/// <summary>
	/// Shows a type in the toolbox, or hides it.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
	public sealed class ToolboxBrowsableAttribute : Attribute
	{
		public ToolboxBrowsableAttribute(bool browsable)
		{
			Browsable = browsable;
		}

		public bool Browsable { get; }
	}
}

namespace Microsoft.VisualStudio.DesignTools.Extensibility.Model
{
	/// <summary>
	/// A designed object: its current value and its properties by name.
	/// </summary>
	public class ModelItem
	{
		public ModelItem(EditingContext context, object currentValue)
		{
			Context = context;
			_currentValue = currentValue;
			Properties = new ModelPropertyCollection(this);
		}

		public EditingContext Context { get; }
		public ModelPropertyCollection Properties { get; }

		public object GetCurrentValue() => _currentValue;

		internal object _currentValue;
	}

	public class ModelPropertyCollection
	{
		internal ModelPropertyCollection(ModelItem parent)
		{
			_parent = parent;
		}

		/// <summary>
		/// The property of that name, made on first use.
		/// </summary>
		public ModelProperty this[string name]
		{
			get
			{
				if (!_properties.TryGetValue(name, out ModelProperty property))
					_properties.Add(name, property = new ModelProperty(_parent, name));
				return property;
			}
		}

		private readonly ModelItem _parent;
		private readonly Dictionary<string, ModelProperty> _properties = new Dictionary<string, ModelProperty>();
	}

	public class ModelProperty
	{
		internal ModelProperty(ModelItem parent, string name)
		{
			Parent = parent;
			Name = name;
		}

		public ModelItem Parent { get; }
		public string Name { get; }

		/// <summary>
		/// The value as a model item; null while the property holds none.
		/// </summary>
		public ModelItem Value => _value == null ? null : new ModelItem(Parent.Context, _value);

		public ModelItem SetValue(object value)
		{
			_value = value;
			return Value;
		}

		public void ClearValue()
		{
			_value = null;
		}

		private object _value;
	}

	/// <summary>
	/// Sets the properties of a control newly placed by the designer.
	/// </summary>
	public class DefaultInitializer
	{
		public virtual void InitializeDefaults(ModelItem item)
		{
		}
	}
}

namespace Microsoft.VisualStudio.DesignTools.Extensibility.Interaction
{
	using Microsoft.VisualStudio.DesignTools.Extensibility.Model;

	/// <summary>
	/// The designer's selection; PrimarySelection is the item acted on.
	/// </summary>
	public class Selection
	{
		public Selection(ModelItem primarySelection)
		{
			PrimarySelection = primarySelection;
		}

		public ModelItem PrimarySelection { get; }
	}

	public class MenuActionEventArgs : EventArgs
	{
		public MenuActionEventArgs(Selection selection)
		{
			Selection = selection;
		}

		public Selection Selection { get; }
	}

	public abstract class MenuBase
	{
		protected MenuBase(string name, string displayName)
		{
			Name = name;
			DisplayName = displayName;
		}

		public string Name { get; }
		public string DisplayName { get; }
	}

	public class MenuAction : MenuBase
	{
		public MenuAction(string displayName) : base(displayName, displayName)
		{
		}

		public event EventHandler<MenuActionEventArgs> Execute;
	}

	public class MenuGroup : MenuBase
	{
		public MenuGroup(string groupName, string displayName) : base(groupName, displayName)
		{
		}

		public IList<MenuBase> Items { get; } = new List<MenuBase>();
	}

	/// <summary>
	/// Adds items to the context menu of the designer's primary selection.
	/// </summary>
	public abstract class PrimarySelectionContextMenuProvider
	{
		public IList<MenuBase> Items { get; } = new List<MenuBase>();
	}
}

namespace Microsoft.VisualStudio.DesignTools.Extensibility.Features
{
	/// <summary>
	/// Attaches a feature provider (menu provider, initializer) to a control type.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
	public sealed class FeatureAttribute : Attribute
	{
		public FeatureAttribute(Type featureProviderType)
		{
			FeatureProviderType = featureProviderType;
		}

		public Type FeatureProviderType { get; }
	}
}

namespace Microsoft.VisualStudio.DesignTools.Extensibility.Metadata
{
	/// <summary>
	/// The design-time attributes of types named by their full names.
	/// </summary>
	public sealed class AttributeTable
	{
		internal AttributeTable(Dictionary<string, List<Attribute>> attributes)
		{
			_attributes = attributes;
		}

		private readonly Dictionary<string, List<Attribute>> _attributes;
	}

	public class AttributeTableBuilder
	{
		public void AddCustomAttributes(string typeName, params Attribute[] attributes)
		{
			if (!_attributes.TryGetValue(typeName, out List<Attribute> list))
				_attributes.Add(typeName, list = new List<Attribute>());
			list.AddRange(attributes);
		}

		public AttributeTable CreateTable()
		{
			return new AttributeTable(new Dictionary<string, List<Attribute>>(_attributes));
		}

		private readonly Dictionary<string, List<Attribute>> _attributes = new Dictionary<string, List<Attribute>>();
	}

	public interface IProvideAttributeTable
	{
		AttributeTable AttributeTable { get; }
	}
}
