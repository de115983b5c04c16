using FenbeRo;
using Newtonsoft.Json;

namespace ModelMaker
{
	/// <summary>
	/// A heading line on a report: text of its own, linked to no item. Level 1 is a heading,
	/// level 2 (or more) a sub-heading; Promote and Demote move between them.
	/// </summary>
	public class Header : ReportLine, IReportHeader, IReportLine
	{
		public const int HeaderLevel = 1;
		public const int SubHeaderLevel = 2;

		private string _text = "";

		public Header()
		{
			HeadingLevel = HeaderLevel;
		}

		/// <summary>The heading's text.</summary>
		public override string Name
		{
			get { return _text; }
			set { XSet(nameof(Name), ref _text, value ?? "", state => _text = state); }
		}

		public new string PreferredName
		{
			get { return Name; }
			set { Name = value; }
		}

		[JsonIgnore]
		public new bool IsHeader => true;

		[JsonIgnore]
		public new bool IsReportHeader => HeadingLevel <= HeaderLevel;

		[JsonIgnore]
		public new bool IsReportSubHeader => HeadingLevel > HeaderLevel;

		/// <summary>A sub-heading becomes a heading.</summary>
		public new void Promote()
		{
			if (HeadingLevel > HeaderLevel) { HeadingLevel = HeadingLevel - 1; }
		}

		/// <summary>A heading becomes a sub-heading.</summary>
		public new void Demote()
		{
			if (HeadingLevel < SubHeaderLevel) { HeadingLevel = HeadingLevel + 1; }
		}

		public override string ToString()
		{
			return "Header '" + Name + "'";
		}
	}
}
