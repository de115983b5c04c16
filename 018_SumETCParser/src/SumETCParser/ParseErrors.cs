/*
 * Serializable list of ParseError entries, into which the parser records syntax errors.
 */
using System;
using System.Collections.Generic;

namespace SumETCParser {
    [Serializable]
	public class ParseErrors : List<ParseError> 
	{}	
}
