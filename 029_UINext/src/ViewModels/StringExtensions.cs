/*
 * Extension helpers on string: a UNC-path test that is false when the text doesn't parse as an
 * absolute Uri, and a null-or-whitespace shortcut.
 */
using System;

namespace UINext.ViewModels
{
  public static class StringExtensions
  {
    public static bool IsUncPath(this string path)
    {
      Uri uri;
      Uri.TryCreate(path, UriKind.Absolute, out uri);
      return uri != null && uri.IsUnc;
    }

    public static bool IsNullOrWhiteSpace(this string value)
    {
      return string.IsNullOrWhiteSpace(value);
    }
  }
}
