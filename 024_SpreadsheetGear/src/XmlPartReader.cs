/*
 * Reads XML parts forward through a wrapped XmlReader, walking child elements with callbacks and
 * turning element text and attributes into numbers, booleans and strings. Traverse and the
 * TraverseElements family call an XmlReadAction for each direct child in an accepted namespace.
 * They skip other children and, for markup-compatibility AlternateContent, read only the Fallback
 * branch. The one-slot array temp holds the current namespace filter, which is set and restored
 * around each action. A hash set and stack track prefixes declared by mc:Ignorable and are trimmed
 * back after each child. Malformed input goes to OnCorruptDocument, which throws IOException
 * unless overridden; the stream constructor needs Rewind before any read.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Xml;

/// <summary>XML Utility.</summary>
internal class XmlPartReader : IDisposable
{
	/// <summary>
	/// Namespace URIs of xml: and xmlns attributes; ReadAttribute switches on them so xml:space is
	/// read and namespace declarations pass without error.
	/// </summary>
	const string namespaceXmlPrefix = "http://www.w3.org/XML/1998/namespace";
	const string namespaceXmlNSPrefix = "http://www.w3.org/2000/xmlns/";

	private System.IO.Stream stream;
	private System.Xml.XmlReader xmlReader;
	private XmlReaderSettings xmlReaderSettings;
	/// <summary>
	/// Ignorable prefixes now in force; hashset and stack are created together on the first
	/// AddIgnorablePrefixes and stay null until then, and the stack keeps insertion order so
	/// RestoreIgnoreState can undo exactly what a child element added.
	/// </summary>
	private HashSet<string> hashset;
	private Stack<string> stack;

	internal ThreadSafeParser Parser;

	[Conditional("DEBUG")]
	internal static void VerifySettings(XmlReaderSettings settings)
	{
	}

	/// <summary>
	/// One-slot namespace filter handed to Traverse as its array; null in slot 0, its initial
	/// value, makes HaveNamespace accept any namespace. Methods that change it save and restore the
	/// previous value, so nested traversals each see their own filter.
	/// </summary>
	private string[] temp = new string[1];

	internal XmlPartReader(String xml, XmlReaderSettings settings, CultureInfo cultureInfo)
	{
		xmlReaderSettings = settings;
		xmlReader = System.Xml.XmlReader.Create(new StringReader(xml), settings);
		Parser = new ThreadSafeParser(cultureInfo, 127);
	}

	/// <summary>
	/// Stores the stream only; xmlReader stays null until Rewind is called, so Rewind must come
	/// before any read or reader property.
	/// </summary>
	internal XmlPartReader(System.IO.Stream stream, XmlReaderSettings settings, CultureInfo cultureInfo)
	{
		this.stream = stream;
		xmlReaderSettings = settings;
		Parser = new ThreadSafeParser(cultureInfo, 127);
	}

	internal bool EOF
	{
		get { return xmlReader.EOF; }
	}

	internal String LocalName
	{
		get { return xmlReader.LocalName; }
	}

	internal String Name
	{
		get { return xmlReader.LocalName; }
	}

	/// <summary>
	/// Null on any node other than an element, such as text or an end tag.
	/// </summary>
	internal String NameIfElement
	{
		get
		{
			if (xmlReader.NodeType != XmlNodeType.Element)
				return null;

			return xmlReader.LocalName;
		}
	}

	/// <summary>
	/// Builds a new XmlReader over the stored stream with the stored settings, replacing any
	/// current reader.
	/// </summary>
	internal void Rewind()
	{
		xmlReader = System.Xml.XmlReader.Create(stream, xmlReaderSettings);
	}

	internal System.Xml.XmlReader XmlReader
	{
		get { return xmlReader; }
	}

	internal static bool IsXmlWhitespace(char ch)
	{
		// The ch <= ' ' test turns away most characters with one comparison before the four exact
		// checks.
		return ch <= ' ' && (ch == ' ' || ch == '\n' || ch == '\r' || ch == '\t');
	}

	[Conditional("DEBUG")]
	internal void DumpDocument()
	{
		// Reads the shared reader through to EOF, so nothing more can be read from this instance
		// afterwards.
		System.Xml.XmlReader reader = xmlReader;
		while (!reader.EOF)
		{
			reader.Read();
			XmlNodeType nodeType = reader.NodeType;
			if (nodeType == XmlNodeType.Element)
			{
				TraceWriter.WriteLine("ELEMENT: '{0}' IsEmptyElement={1}", new object[] { reader.Name, reader.IsEmptyElement });
				int count = reader.AttributeCount;
				for (int i = 0; i < count; i++)
				{
					if (i == 0)
						reader.MoveToFirstAttribute();
					else
						reader.MoveToNextAttribute();
					string name = LocalName;
					string value = reader.Value;
					TraceWriter.Write("  ");
					TraceWriter.WriteLine("{0}='{1}'", new object[] { name, value });
				}
			}
			else if (nodeType == XmlNodeType.Document)
			{
				TraceWriter.WriteLine("DOCUMENT: {0}", new object[] { reader.Name });
			}
		}
	}

	[Conditional("DUMP")]
	internal void DumpIndent()
	{
		for (int i = 0; i < xmlReader.Depth; i++)
			TraceWriter.Write(" ");
	}

	[Conditional("DUMP")]
	internal void DumpNode()
	{
		for (int i = 0; i < xmlReader.Depth; i++)
			TraceWriter.Write(" ");
		TraceWriter.WriteLine("name={0} nodeType={1} prefix={2} depth={3}", new object[] { xmlReader.Name, xmlReader.NodeType, xmlReader.Prefix, xmlReader.Depth });
	}

	#region Basic read methods that skip insignificant content.
	internal bool IsEmptyAarElement
	{
		get
		{
			// True when the current node has no attributes and is either self-closing or has an
			// empty Value.
			if (this.XmlReader.AttributeCount != 0)
				return false;

			if (!this.XmlReader.IsEmptyElement && this.XmlReader.Value.Length != 0)
				return false;

			return true;
		}
	}
	#endregion

	#region Attributes
	/// <summary>
	/// Positions the reader on each attribute in turn before calling action, so action reads the
	/// attribute through XmlReader; then moves back to the element so callers continue from there.
	/// Returns the number visited, 0 when there are none.
	/// </summary>
	internal int TraverseAttributes(XmlReadAction action)
	{
		int num = 0;
		System.Xml.XmlReader xmlReader = this.XmlReader;
		if (xmlReader.MoveToFirstAttribute())
		{
			do
			{
				action();
				++num;
			}
			while (xmlReader.MoveToNextAttribute());
			xmlReader.MoveToElement();
		}
		return num;
	}

	internal void AfterReadStartElement()
	{
	}

	/// <summary>
	/// Skips the current element with all of its content.
	/// </summary>
	internal void SkipElement()
	{
		// Starting on a start tag at depth d, reads into the content and skips each subtree until
		// the reader sits on the EndElement at depth d; for <a><b/><c>x</c></a> it stops on </a>.
		// A self-closing element is left where it is.
		int depth = xmlReader.Depth;
		if (!xmlReader.IsEmptyElement)
		{
			xmlReader.Read();
			while (xmlReader.Depth > depth || xmlReader.NodeType != XmlNodeType.EndElement)
				xmlReader.Skip();
		}
	}

	internal void TraverseElement(string _namespace, XmlReadAction action)
	{
		// Sets the filter only while action runs; action is called once, for the current element.
		string temp = this.temp[0];
		this.temp[0] = _namespace;
		action();
		this.temp[0] = temp;
	}

	internal int TraverseElements(string _namespace, XmlReadAction action)
	{
		string temp = this.temp[0];
		this.temp[0] = _namespace;
		int num = this.Traverse(action, this.temp);
		this.temp[0] = temp;
		return num;
	}

	internal int TraverseElements(string[] namespaces, XmlReadAction action)
	{
		return this.Traverse(action, namespaces);
	}

	internal int ReadAttributesAndTraverseElements(XmlReadAction action)
	{
		// Reads the current element's attributes first, so prefixes it declares ignorable apply to
		// its children.
		ReadIgnorableAttributes();
		return this.Traverse(action, this.temp);
	}

	internal int ReadAttributesAndTraverseElements(string _namespace, XmlReadAction action)
	{
		var temp = this.temp[0];
		this.temp[0] = _namespace;
		ReadIgnorableAttributes();
		int num = this.Traverse(action, this.temp);
		this.temp[0] = temp;
		return num;
	}

	internal int TraverseElements(XmlReadAction action)
	{
		return this.Traverse(action, this.temp);
	}

	internal bool HaveNamespace(string[] namespaces)
	{
		// Returns true at the first null entry or the first match, in array order. The test
		// compares references, so an equal string held in a different instance does not match.
		int index = 0;
		string namespaceURI = xmlReader.NamespaceURI;
		bool found;
		do
		{
			string _namespace = namespaces[index];
			if (_namespace == null)
				return true;
			found = (object)_namespace == (object)namespaceURI;
			if (found)
				break;
			index++;
		}
		while (index < namespaces.Length);

		return found;
	}

	internal bool HaveNamespace(string _namespace)
	{
		string namespaceURI = xmlReader.NamespaceURI;
		return (object)_namespace == (object)namespaceURI;
	}
	#endregion

	#region Read methods that skip insignificant content.
	private int Traverse(XmlReadAction action, string[] namespaces)
	{
		int num = 0;
		System.Xml.XmlReader xmlReader = this.XmlReader;
		// Only direct children are visited: depth is one level below the parent, and deeper
		// elements the action leaves unread are passed over. For <row> at depth 2, each <c> at
		// depth 3 goes to action. Returns the number of children handed to action.
		int depth = xmlReader.Depth + 1;
		if (!xmlReader.IsEmptyElement)
		{
			string name = this.XmlReader.Name;
			while (!xmlReader.EOF)
			{
				xmlReader.Read();
				switch (xmlReader.NodeType)
				{
					case XmlNodeType.Element:
						if (xmlReader.Depth == depth)
						{
							if (HaveNamespace(namespaces))
							{
								// Saves the prefix stack depth so prefixes declared ignorable on
								// this child are dropped once the action returns.
								int num2 = PrefixStackDepth();
								action();
								RestoreIgnoreState(num2);
								num++;
								// If the action moved the reader above the children, for example
								// onto the parent's end tag, the loop must stop here.
								if (xmlReader.Depth < depth)
									return num;
							}
							else if (HaveNamespace(XmlNamespaces.markupCompatibility) && Name == "AlternateContent")
							{
								// Captures the filter before TraverseElements overwrites temp[0]
								// with the markup-compatibility namespace, so Fallback children
								// are matched against the original namespace; Choice branches and
								// anything else are skipped.
								string prefixes = temp[0];
								TraverseElements(XmlNamespaces.markupCompatibility, () =>
								{
									switch (Name)
									{
										case "Choice": SkipElement(); break;
										case "Fallback": TraverseElements(prefixes, action); break;
										default: SkipElement(); break;
									}
								});
							}
							else
							{
								SkipElement();
							}
						}
						break;

					case XmlNodeType.EndElement:
						// Stops at an end tag whose qualified name equals the parent's.
						if (xmlReader.Name == name)
							return num;
						break;
				}
			}
		}

		return num;
	}

	internal int Traverse(string localName, string _namespace, XmlReadAction action)
	{
		// Searches forward for every element with this local name and namespace, not only among
		// children, treating each as a parent whose children go to action.
		string saved = temp[0];
		temp[0] = _namespace;
		int num = Traverse(action, localName, temp);
		temp[0] = saved;
		return num;
	}

	internal int Traverse(string localName, string[] namespaces, XmlReadAction action)
	{
		string saved = temp[0];
		// Only the first namespace goes into temp, where the AlternateContent Fallback path picks
		// it up; the full array still filters the matches.
		temp[0] = namespaces[0];
		int num = Traverse(action, localName, namespaces);
		temp[0] = saved;
		return num;
	}

	private int Traverse(XmlReadAction action, string localName, string[] namespaces)
	{
		int num = 0;

		var xmlReader = XmlReader;
		// Runs to EOF, so the count includes matching elements anywhere later in the document,
		// each with its own ignorable-prefix scope.
		while (!xmlReader.EOF)
		{
			xmlReader.Read();
			if (xmlReader.NodeType == XmlNodeType.Element && xmlReader.LocalName == localName && HaveNamespace(namespaces))
			{
				int result = PrefixStackDepth();
				ReadIgnorableAttributes();
				Traverse(action, namespaces);
				RestoreIgnoreState(result);
				num++;
			}
		}

		return num;
	}

	internal void ReadNext()
	{
		xmlReader.Read();
	}

	/// <summary>Reads the next node and moves to its content.</summary>
	internal void ReadContent()
	{
		xmlReader.Read();
		xmlReader.MoveToContent();
	}

	/// <summary>
	/// All content of an element will be skipped until its end element.
	/// </summary>
	internal void SkipToEndElement()
	{
		// Any child element before the end tag is corrupt, as is reaching EOF; returns positioned
		// on the first EndElement.
		while (true)
		{
			xmlReader.Read();
			XmlNodeType nodeType = xmlReader.NodeType;
			if (nodeType != XmlNodeType.Element)
			{
				if (nodeType == XmlNodeType.EndElement)
					return;
			}
			else
			{
				OnCorruptDocument();
			}
			if (xmlReader.EOF)
				OnCorruptDocument();
		}
	}

	/// <summary>Reads until text or an end element is found.</summary>
	/// <returns>true if text was found; false otherwise.</returns>
	internal bool ReadUntilText()
	{
		// Returns true on a text node and false on an end tag; other nodes are stepped over, while
		// a child element or EOF is corrupt.
		while (true)
		{
			xmlReader.Read();
			switch (xmlReader.NodeType)
			{
				case XmlNodeType.Text:
				return true;
				case XmlNodeType.EndElement:
				return false;
				case XmlNodeType.Element:
				OnCorruptDocument();
				break;
			}
			if (xmlReader.EOF)
				OnCorruptDocument();
		}
	}

	/// <summary>
	/// Like ReadUntilText, but whitespace nodes of either kind also count as text.
	/// </summary>
	internal bool ReadUntilTextOrWhitespace()
	{
		while (true)
		{
			xmlReader.Read();
			switch (xmlReader.NodeType)
			{
				case XmlNodeType.Text:
				case XmlNodeType.Whitespace:
				case XmlNodeType.SignificantWhitespace:
				return true;
				case XmlNodeType.EndElement:
				return false;
				case XmlNodeType.Element:
				OnCorruptDocument();
				break;
			}

			if (xmlReader.EOF)
				OnCorruptDocument();
		}
	}

	/// <summary>
	/// Stops on text or significant whitespace and steps over plain whitespace.
	/// </summary>
	internal bool ReadUntilSignificantText()
	{
		while (true)
		{
			xmlReader.Read();
			switch (xmlReader.NodeType)
			{
				case XmlNodeType.Text:
				case XmlNodeType.SignificantWhitespace:
				return true;
				case XmlNodeType.EndElement:
				return false;
				case XmlNodeType.Element:
				OnCorruptDocument();
				break;
			}
			if (xmlReader.EOF)
				OnCorruptDocument();
		}
	}

	internal void ExpectStartElement()
	{
		xmlReader.ReadStartElement();
	}

	internal int IndexOfStart(string[] names)
	{
		string localName = xmlReader.LocalName;
		for (int index = 0; index < names.Length; ++index)
		{
			if (localName.Equals(names[index]))
				return index;
		}

		return -1;
	}

	internal int ReadInt32Element(int min, int max)
	{
		// An empty element, an end tag before any text, unparsable text or a value outside
		// min..max inclusive all reach OnCorruptDocument; with min 1 and max 9, text 12 is
		// rejected. The final return 0 is reached only if an override does not throw.
		if (!xmlReader.IsEmptyElement && ReadUntilText())
		{
			int num = ReadInt32();
			if (num >= min && num <= max)
				return num;
		}

		OnCorruptDocument();
		return 0;
	}
	#endregion

	#region Markup compatibility
	internal void ReadPreserveSpace()
	{
		// The xml:space result is discarded; only the corruption and Ignorable handling of
		// ReadAttribute matter here.
		bool preserveSpace = false;
		ReadAttribute(ref preserveSpace);
	}

	internal void ReadIgnorableAttributes()
	{
		// Every attribute goes through ReadAttribute, so each must be xml:, a namespace
		// declaration, in the markup-compatibility namespace or under an ignorable prefix;
		// anything else is corrupt.
		if (xmlReader.AttributeCount != 0)
			TraverseAttributes(() => ReadPreserveSpace());
	}

	internal int PrefixStackDepth()
	{
		if (stack == null)
			return 0;
		return stack.Count;
	}

	internal void RestoreIgnoreState(int depth)
	{
		if (stack != null)
		{
			// Pops and forgets prefixes until the stack is back to depth: with depth 2 saved and
			// one new prefix declared by a child making 3, restoring removes just that one.
			while (stack.Count > depth)
				hashset.Remove(stack.Pop());
		}
	}

	internal bool IsIgnorablePrefix()
	{
		if (hashset != null)
		{
			string prefix = XmlReader.Prefix;
			if (hashset.Contains(prefix))
				return true;
		}
		return false;
	}

	internal void ReadAttribute(ref bool preserveSpace)
	{
		switch (XmlReader.NamespaceURI)
		{
			case namespaceXmlPrefix:
				// preserveSpace changes only for xml:space, and is true only when the value is
				// preserve.
				if (XmlReader.LocalName == "space")
					preserveSpace = XmlReader.Value == "preserve";
				return;

			case namespaceXmlNSPrefix:
				return;

			default:
				if (HaveNamespace(XmlNamespaces.markupCompatibility))
				{
					if (XmlReader.LocalName == "Ignorable")
						AddIgnorablePrefixes(XmlReader.Value);
					return;
				}
				break;
		}

		// An attribute outside these namespaces is accepted when its prefix is ignorable,
		// including one declared by mc:Ignorable later on the same element, which GetAttribute
		// reads from the element.
		if (!IsIgnorablePrefix())
		{
			string ignorable = XmlReader.GetAttribute("Ignorable", XmlNamespaces.markupCompatibility);
			if (ignorable != null)
			{
				AddIgnorablePrefixes(ignorable);
				if (IsIgnorablePrefix())
					return;
			}
			OnCorruptDocument();
		}
	}

	private void AddIgnorablePrefixes(string prefixes)
	{
		if (hashset == null)
		{
			hashset = new HashSet<string>();
			stack = new Stack<string>();
		}

		// Prefixes are split on single spaces: "a b" adds two.
		if (!prefixes.Contains(" "))
		{
			AddIgnorablePrefix(prefixes);
			return;
		}

		string[] parts = prefixes.Split(new char[] { ' ' });
		for (int index = 0; index < parts.Length; index++)
			AddIgnorablePrefix(parts[index]);
	}

	private void AddIgnorablePrefix(string prefix)
	{
		// A prefix already in force is not pushed again, so popping never removes one declared by
		// an enclosing element.
		if (!hashset.Contains(prefix))
		{
			hashset.Add(prefix);
			stack.Push(prefix);
		}
	}

	internal void SkipUnknownElement()
	{
		if (IsIgnorablePrefix())
		{
			SkipElement();
			return;
		}
		OnUnexpectedElement();
	}

	internal void OnUnexpectedElement()
	{
		OnCorruptDocument();
	}

	internal virtual void OnCorruptDocument()
	{
		// Every failure path ends here; the values callers return after calling it are reached
		// only when an override returns.
		throw new IOException("Corrupt XML document.");
	}

	internal void ReadAttributes(ref bool preserveSpace)
	{
		// The ref parameter is copied into a local because a lambda cannot capture a ref
		// parameter, and written back afterwards.
		bool preserve = preserveSpace;
		if (xmlReader.AttributeCount != 0)
			TraverseAttributes(() => ReadAttribute(ref preserve));
		preserveSpace = preserve;
	}

	internal void SkipIgnorableContent()
	{
		// Reads up to the end tag; a child element is allowed only under an ignorable prefix,
		// otherwise the document is corrupt.
		if (!xmlReader.IsEmptyElement)
		{
			while (true)
			{
				xmlReader.Read();
				xmlReader.MoveToContent();
				XmlNodeType nodeType = xmlReader.NodeType;
				if (nodeType == XmlNodeType.Element)
				{
					if (!IsIgnorablePrefix())
						OnCorruptDocument();
				}
				else if (nodeType == XmlNodeType.EndElement)
				{
					return;
				}
			}
		}
	}

	internal void RejectChildElements()
	{
		TraverseElements(() => OnCorruptDocument());
	}

	[Conditional("DEBUG")]
	internal void VerifyPosition()
	{
	}
	#endregion

	#region Primitive read methods that don't skip insignificant content and require content.
	internal bool TryReadBoolean(out bool value)
	{
		Parser.FillParser(XmlReader, false);
		value = false;
		// Accepts 1 or TRUE in any case as true and 0 or FALSE as false; any other text returns
		// false with value false.
		if (Parser.Matches("1") || Parser.MatchesIgnoreCase("TRUE"))
		{
			value = true;
			return true;
		}
		if (Parser.Matches("0") || Parser.MatchesIgnoreCase("FALSE"))
			return true;
		return false;
	}

	internal bool ReadBoolean()
	{
		bool value;
		if (TryReadBoolean(out value))
			return value;

		OnCorruptDocument();
		return false;
	}

	internal bool TryReadDouble(string number, out double value)
	{
		value = 0;
		Parser.Reset(number);
		// Unlike ReadDouble, these also require Parser.IsAtEnd after the number, so text left over
		// makes the result false.
		return Parser.TryReadDouble(ref value) && Parser.IsAtEnd();
	}

	internal bool TryReadDouble(CharSegment number, out double value)
	{
		value = 0;
		Parser.Read(number);
		return Parser.TryReadDouble(ref value) && Parser.IsAtEnd();
	}

	internal bool TryReadInt32(CharSegment number, out int value)
	{
		Parser.Read(number);
		return Parser.TryReadInt32(out value) && Parser.IsAtEnd();
	}

	internal double ReadDouble()
	{
		Parser.FillParser(XmlReader, false);
		double d = 0;
		if (Parser.TryReadDouble(ref d))
			return d;

		OnCorruptDocument();
		return 0;
	}

	internal bool TryReadInt32Attribute(string name, out int value)
	{
		// A missing attribute returns false with value 0; an attribute that is present but
		// unparsable is corrupt.
		string text = XmlReader.GetAttribute(name);
		if (text != null)
		{
			Parser.Reset(text);
			if (Parser.TryReadInt32(out value))
				return true;
			OnCorruptDocument();
		}
		value = 0;
		return false;
	}

	internal int ReadInt32()
	{
		Parser.FillParser(xmlReader, false);
		int value;
		if (!Parser.TryReadInt32(out value))
			OnCorruptDocument();
		return value;
	}

	internal long ReadInt64()
	{
		Parser.FillParser(xmlReader, false);
		long value;
		if (!Parser.TryReadInt64(out value))
			OnCorruptDocument();
		return value;
	}

	internal uint ReadUInt32()
	{
		Parser.FillParser(XmlReader, false);
		uint value;
		if (!Parser.TryReadUInt32(out value))
			OnCorruptDocument();
		return value;
	}

	internal bool TryReadUInt16(out ushort value)
	{
		Parser.FillParser(XmlReader, false);
		uint value2;
		// The non-short-circuit & ensures value is assigned on every path; the equality then
		// rejects values that do not fit, as 70000 becomes 4464 as a ushort and fails.
		return Parser.TryReadUInt32(out value2) & (value = (ushort)value2) == value2;
	}

	internal ushort ReadUInt16()
	{
		System.UInt16 value;
		if (!TryReadUInt16(out value))
			OnCorruptDocument();
		return value;
	}

	/// <summary>
	/// Reads Value -OR- retunrs empty string if empty element.
	/// There is no expection if text is found;
	/// unlike all other Primative read types that depend upon Text Content.
	/// </summary>
	internal String ReadValue()
	{
		// Returns Value of the current node without moving the reader.
		return xmlReader.Value;
	}

	internal int ReadInt32Number(int min, int max)
	{
		int num = ReadInt32();
		if (num < min || num > max)
			OnCorruptDocument();
		return num;
	}
	#endregion

	#region Read General Elements: May have no text/value
	internal String ReadText()
	{
		System.Xml.XmlReader x = xmlReader;
		// Returns "" for a self-closing element or one with no text before its end tag; otherwise
		// returns the text and leaves the reader on the end tag.
		if (!x.IsEmptyElement && ReadUntilSignificantText())
		{
			string value = x.Value;
			SkipToEndElement();
			return value;
		}
		return "";
	}

	internal void
		ReadSignificantWhitespace()
	{
		System.Xml.XmlReader x = xmlReader;
		if (!x.IsEmptyElement && ReadUntilSignificantText())
		{
			// Parser holds the text when there is some and is cleared otherwise, so later Parser
			// reads see empty input.
			Parser.FillParser(x, false);
			SkipToEndElement();
		}
		else
		{
			Parser.Clear();
		}
	}

	internal String ReadString()
	{
		System.Xml.XmlReader x = xmlReader;
		// Unlike ReadText, plain whitespace text is returned as well.
		if (!x.IsEmptyElement && ReadUntilTextOrWhitespace())
		{
			string value = x.Value;
			SkipToEndElement();
			return value;
		}
		return "";
	}
	#endregion

	#region Read Types
	internal double DoubleElement(string name)
	{
		// Needs exactly one attribute with the given name; after reading, the reader goes back to
		// the element, and any other count or name is corrupt.
		if (this.XmlReader.AttributeCount == 1)
		{
			this.XmlReader.MoveToFirstAttribute();
			if (this.XmlReader.LocalName == name)
			{
				double result = this.ReadDouble();
				this.XmlReader.MoveToElement();
				return result;
			}
		}
		this.OnCorruptDocument();
		return -1.0;
	}

	internal double DoubleElementVal()
	{
		return this.DoubleElement("val");
	}

	internal int Int32Element(string name)
	{
		if (this.XmlReader.AttributeCount == 1)
		{
			this.XmlReader.MoveToFirstAttribute();
			if (this.XmlReader.LocalName == name)
			{
				int result = this.ReadInt32();
				this.XmlReader.MoveToElement();
				return result;
			}
		}
		this.OnCorruptDocument();
		return -1;
	}

	internal int Int32ElementVal()
	{
		return this.Int32Element("val");
	}

	internal string StringElement(string name)
	{
		if (this.XmlReader.AttributeCount == 1)
		{
			this.XmlReader.MoveToFirstAttribute();
			if (this.XmlReader.LocalName == name)
			{
				string value = this.XmlReader.Value;
				this.XmlReader.MoveToElement();
				return value;
			}
		}
		this.OnCorruptDocument();
		return null;
	}

	internal string StringElementVal()
	{
		return this.StringElement("val");
	}

	internal string StringElementValOrNull(string name, string opt)
	{
		int attributeCount = this.XmlReader.AttributeCount;
		string result;
		// No attributes yields opt; one attribute must have the given name, and more than one is
		// corrupt.
		if (attributeCount == 0)
		{
			result = opt;
		}
		else if (attributeCount == 1)
		{
			this.XmlReader.MoveToFirstAttribute();
			if (this.XmlReader.LocalName == name)
			{
				string value = this.XmlReader.Value;
				this.XmlReader.MoveToElement();
				result = value;
			}
			else
			{
				this.OnCorruptDocument();
				result = null;
			}
		}
		else
		{
			this.OnCorruptDocument();
			result = null;
		}
		return result;
	}

	internal string StringElementValOrNull(string opt)
	{
		return this.StringElementValOrNull("val", opt);
	}

	/// <summary>
	/// Reads and verifies an Int32 element of the format: Whatever with one named attribute that is in range.
	/// </summary>
	internal int Int32ElementVal(string name, int min, int max, int opt)
	{
		switch (this.XmlReader.AttributeCount)
		{
			case 0:
				return opt;

			case 1:
				this.XmlReader.MoveToFirstAttribute();
				if (this.XmlReader.LocalName == name)
				{
					int num = this.ReadInt32();
					// The range is inclusive; the reader returns to the element before the check,
					// so a value out of range is reported from the element.
					bool flag = num >= min && !(num > max);
					this.XmlReader.MoveToElement();
					if (flag)
						return num;
				}
				break;
		}
		this.OnCorruptDocument();
		return -1;
	}

	/// <summary>
	/// Reads and verifies an Int32 element of the format: Whatever with one attribute 'val' that is in range.
	/// </summary>
	internal int Int32ElementVal(int min, int max, int opt)
	{
		return this.Int32ElementVal("val", min, max, opt);
	}

	/// <summary>
	/// Reads and verifies a Double element of the format: Whatever with one named attribute that is in range.
	/// </summary>
	internal double DoubleElementVal(string name, double min, double max, double opt)
	{
		switch (this.XmlReader.AttributeCount)
		{
			case 0:
				return opt;

			case 1:
				this.XmlReader.MoveToFirstAttribute();
				if (this.XmlReader.LocalName == name)
				{
					double num = this.ReadDouble();
					bool flag = num >= min && num <= max;
					XmlReader.MoveToElement();
					if (flag)
						return num;
				}
				break;
		}
		this.OnCorruptDocument();
		return -1.0;
	}
	#endregion

	#region IDisposable Members

	public virtual void Dispose()
	{
		// Closes the stream and disposes the reader, leaving both null, so the instance cannot
		// read again.
		if (stream != null)
		{
			stream.Close();
			stream = null;
		}

		if (xmlReader != null)
		{
			(xmlReader as IDisposable).Dispose();
			xmlReader = null;
		}

		xmlReaderSettings = null;
		temp[0] = null;
	}

	#endregion
}
