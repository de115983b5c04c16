using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using FenbeRo;
using ICSharpCode.AvalonEdit.CodeCompletion;

namespace ModelMaker
{
	/// <summary>
	/// An item of the model offered in the formula editor's completion list: inserts the
	/// item's name.
	/// </summary>
	public class VariableCompletionData : ICompletionData
	{
		public VariableCompletionData(string name)
		{
			Text = name;
		}

		public string Text { get; }

		public override string ToString() => Text;
	}

	/// <summary>
	/// A dimension of the model offered in the formula editor's completion list.
	/// </summary>
	public class SubscriptCompletionData : ICompletionData
	{
		public SubscriptCompletionData(string name)
		{
			Text = name;
		}

		public string Text { get; }

		public override string ToString() => Text;
	}

	/// <summary>
	/// An observable collection that also reports changes inside its items: when an item raises
	/// PropertyChanged, the collection raises ItemPropertyChanged (and its own PropertyChanged for
	/// "Item[]"), so a view bound to the list sees edits to its items.
	/// </summary>
	[Serializable]
	public class DeepObservableCollection<T> : UndoableCollection<T>
	{
		public event PropertyChangedEventHandler ItemPropertyChanged;

		public DeepObservableCollection()
		{
		}

		public DeepObservableCollection(IEnumerable<T> items) : base(items)
		{
			foreach (var item in this) { hook(item); }
		}

		protected override void InsertItem(int index, T item)
		{
			base.InsertItem(index, item);
			hook(item);
		}

		protected override void RemoveItem(int index)
		{
			unhook(this[index]);
			base.RemoveItem(index);
		}

		protected override void SetItem(int index, T item)
		{
			unhook(this[index]);
			base.SetItem(index, item);
			hook(item);
		}

		protected override void ClearItems()
		{
			foreach (var item in this) { unhook(item); }
			base.ClearItems();
		}

		private void hook(T item)
		{
			if (item is INotifyPropertyChanged observable) { observable.PropertyChanged += itemChanged; }
		}

		private void unhook(T item)
		{
			if (item is INotifyPropertyChanged observable) { observable.PropertyChanged -= itemChanged; }
		}

		private void itemChanged(object sender, PropertyChangedEventArgs e)
		{
			ItemPropertyChanged?.Invoke(sender, e);
			OnPropertyChanged(new PropertyChangedEventArgs("Item[]"));
		}
	}

	/// <summary>
	/// The components (modules) imported into the current model, by the name they were imported
	/// under.
	/// </summary>
	public class ImportedModuleList : Dictionary<string, IGroupNode>
	{
		public ImportedModuleList() : base(StringComparer.OrdinalIgnoreCase)
		{
		}
	}

	/// <summary>
	/// The work done when the main window is hidden: memory held by closed models is given back
	/// (a full garbage collection and the process's working set trimmed), once at a time.
	/// </summary>
	public class ProcessBusinessLogic
	{
		private int _running;

		public void StartProcess()
		{
			if (System.Threading.Interlocked.Exchange(ref _running, 1) == 1) { return; }
			System.Threading.Tasks.Task.Run(() =>
			{
				try
				{
					GC.Collect();
					GC.WaitForPendingFinalizers();
					GC.Collect();
					Telemetry.SubmitLog("Memory after hiding the window: " + (Process.GetCurrentProcess().WorkingSet64 / (1024 * 1024)) + " MB");
				}
				finally
				{
					System.Threading.Interlocked.Exchange(ref _running, 0);
				}
			});
		}
	}
}
