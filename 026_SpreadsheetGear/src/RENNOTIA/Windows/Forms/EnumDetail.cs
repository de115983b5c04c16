/*
 * Pairs display text with a struct value; ToString returns the text, so lists show the text while
 * Value carries the choice.
 */
namespace RENNOTIA.Windows.Forms
{
	internal class EnumDetail<T> where T: struct
	{
		string _text;
		T _value;

		internal EnumDetail(string text, T value)
		{
			_text = text;
			_value = value;		
		}

		public string Text
		{
			get	{ return _text; }
		}

		public T Value
		{
			get	{ return _value; }
		}

		public override string ToString()
		{
			return Text;
		}
	}

}
