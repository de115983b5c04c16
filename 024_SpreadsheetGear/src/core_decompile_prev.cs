/*
 * Hit-tests pointer coordinates against a view's column run, row run and corner areas, and
 * classifies and follows worksheet hyperlinks. The two Find*RunAsync methods reset search state on
 * the options object and check the area. They then probe a leading band and walk the segments from
 * last to first. Each probe goes through FindNearestBy*Async, which wraps the lookup between
 * starting an action and finishing it. FollowAsync dispatches on GetKind and passes any exception
 * to the host's error handler, while the mail helpers add or strip a subject query on an address.
 */
using System;
using System.Threading.Tasks;
using SpreadsheetGear;

internal static class CellSearchHelpers
{
	/// <summary>
	/// Returns true only when view.ꇈ() is true and the point lies in the half-open box;
	/// includeButtons widens the right edge by metrics.謮(90).
	/// </summary>
	internal static bool IsInColumnRunArea(뮿 view, 坙 metrics, int x, int y, bool includeButtons)
	{
		if (view.ꇈ())
		{
			쓾 runs = view.訧();
			if (x >= runs.슨() && x < runs.뭷() + (includeButtons ? metrics.謮(90) : 0) && (y >= view.ꃁ() && y < view.ꗤ()))
			{
				return true;
			}
			return false;
		}
		return false;
	}

	internal static async Task<옅> FindColumnRunAsync(뮿 view, 虷 actions, IWorksheet worksheet, int x, int y, 撴 options)
	{
		options.訧(-1);
		options.訧(false);
		if (!IsInColumnRunArea(view, (坙)options, x, y, true))
		{
			return null;
		}
		int tolerance = ((坙)options).謮(90);
		// Records the gap between the adjusted x and the raw x; the vertical gap is zeroed because
		// this search is horizontal.
		options.酘 = options.鞂().ꟲ().轊(x) - x;
		options.鉟 = 0;
		int count = view.ꟲ().鞂();
		if (count > 0)
		{
			options.訧(view.ꏖ());
		}
		else
		{
			options.訧(view.鮞());
		}
		// Level -1 makes FindNearestByColumnAsync use the view's current level plus one for this
		// leading probe.
		옅 result = await 蝾.謮<옅>(actions, FindNearestByColumnAsync(view, actions, worksheet, x, options.贼(), -1, tolerance, options));
		if (result != null)
		{
			return result;
		}
		// Walks indexes from count-1 down to 0. For each segment it first probes the band after
		// one of its values, then checks the other. Example: with tolerance 6 and value 100, any x
		// from 94 to 106 returns the run.
		int index = count;
		while (index-- > 0)
		{
			옅 run = view.訧().ColumnRuns().贼(index);
			뮿.SearchSegment segment = view.ꟲ().鞂(index);
			options.訧(segment.鉟());
			result = await 蝾.謮<옅>(actions, FindNearestByColumnAsync(view, actions, worksheet, x, options.贼(), run.謮(), tolerance, options));
			if (result != null)
			{
				return result;
			}
			options.訧(segment.鍦());
			if (x >= options.贼() - tolerance && x <= options.贼() + tolerance)
			{
				return run;
			}
		}
		return null;
	}

	internal static bool IsInRowRunArea(뮿 view, 坙 metrics, int x, int y, bool includeButtons)
	{
		if (view.骗())
		{
			쓾 runs = view.訧();
			if (x >= view.颉() && x < view.鮞() && y >= runs.송() && y < runs.뱾() + (includeButtons ? metrics.訧(60) : 0))
			{
				return true;
			}
			return false;
		}
		return false;
	}

	internal static async Task<옅> FindRowRunAsync(뮿 view, 虷 actions, IWorksheet worksheet, int x, int y, 撴 options)
	{
		options.訧(-1);
		options.訧(false);
		if (!IsInRowRunArea(view, (坙)options, x, y, true))
		{
			return null;
		}
		// Mirrors FindColumnRunAsync on the vertical axis, using metric 60 and swapped offsets.
		int tolerance = ((坙)options).訧(60);
		options.酘 = 0;
		options.鉟 = options.鞂().ꟲ().蹃(y) - y;
		int count = view.ꛫ().鞂();
		if (count > 0)
		{
			options.訧(view.麳());
		}
		else
		{
			options.訧(view.ꗤ());
		}
		옅 result = await 蝾.謮<옅>(actions, FindNearestByRowAsync(view, actions, worksheet, y, options.贼(), -1, tolerance, options));
		if (result != null)
		{
			return result;
		}
		int index = count;
		while (index-- > 0)
		{
			옅 run = view.訧().RowRuns().贼(index);
			뮿.SearchSegment segment = view.ꛫ().鞂(index);
			options.訧(segment.鑭());
			result = await 蝾.謮<옅>(actions, FindNearestByRowAsync(view, actions, worksheet, y, options.贼(), run.謮(), tolerance, options));
			if (result != null)
			{
				return result;
			}
			options.訧(segment.麳());
			if (y >= options.贼() - tolerance && y <= options.贼() + tolerance)
			{
				return run;
			}
		}
		return null;
	}

	/// <summary>
	/// The result is true only when view.轊() is true and x and y fall inside half-open bounds.
	/// </summary>
	internal static bool IsInCornerArea(뮿 view, int x, int y)
	{
		if (view.轊() && x >= view.颉() && x < view.鮞() && y >= view.ꃁ())
		{
			return y < view.ꗤ();
		}
		return false;
	}

	private static async Task<옅> FindNearestByColumnAsync(뮿 view, 虷 actions, IWorksheet worksheet, int position, int start, int level, int size, 撴 options)
	{
		options.訧(false);
		// Accepts positions from start + size/2 through start + size, using integer division. For
		// start 100 and size 9, only 104 to 109 pass.
		if (position < start + size / 2 || position > start + size)
		{
			return null;
		}
		// The finally block calls 며() on the view's object and finishes the action even if the
		// lookup throws, so each start here is paired with a finish.
		await 蝾.谵(actions, actions.韮(虷.ActionKind.谵));
		勵 levels = view.谵().륩();
		try
		{
			if (level == -1)
			{
				level = view.谵().鑭() + 1;
			}
			옅 found = view.訧().訧(levels, level, false);
			if (found != null)
			{
				options.訧(true);
				return found;
			}
		}
		finally
		{
			view.谵().며();
			await 蝾.谵(actions, actions.飵());
		}
		return null;
	}

	private static async Task<옅> FindNearestByRowAsync(뮿 view, 虷 actions, IWorksheet worksheet, int position, int start, int level, int size, 撴 options)
	{
		options.訧(false);
		if (position < start + size / 2 || position > start + size)
		{
			return null;
		}
		await 蝾.谵(actions, actions.韮(虷.ActionKind.谵));
		勵 levels = view.谵().륩();
		try
		{
			if (level == -1)
			{
				level = view.谵().갎() + 1;
			}
			// Same lookup as the column version, but passes true and takes the default level from
			// 갎().
			옅 found = view.訧().訧(levels, level, true);
			if (found != null)
			{
				options.訧(true);
				return found;
			}
		}
		finally
		{
			view.谵().며();
			await 蝾.谵(actions, actions.飵());
		}
		return null;
	}
}
internal class HyperlinkNavigator
{
	private 絜 Host
	{
		get;
	}

	internal HyperlinkNavigator(絜 host)
	{
		Host = host;
	}

	internal async Task FollowAsync(虷 actions, IHyperlink hyperlink, 䓛 context)
	{
		// Exceptions from every branch, including those thrown below, go to the host's handler
		// instead of escaping.
		try
		{
			switch (GetKind(hyperlink))
			{
			case 볪.謮:
			{
				string url = hyperlink.Address;
				string subAddress = hyperlink.SubAddress;
				if (subAddress != null)
				{
					// The subaddress becomes a URL fragment, so the subaddress Sheet2!A1 is
					// appended as #Sheet2!A1.
					url = url + "#" + subAddress;
				}
				힠.訧(url);
				break;
			}
			case 볪.谵:
				힠.訧(hyperlink.Address);
				break;
			case 볪.贼:
			{
				string fileName = hyperlink.Address;
				if (fileName == null || !Host.괕())
				{
					break;
				}
				// A match found with true is reused. If there is none but a match is found with
				// false, the name clashes and an error is thrown. Otherwise the host opens the
				// file.
				IWorkbook workbook = 몸.訧(Host.酘(), fileName, true);
				if (workbook == null)
				{
					if (몸.訧(Host.酘(), fileName, false) != null)
					{
						throw new Exception("A workbook with the same filename is already opened.");
					}
					try
					{
						workbook = await Host.訧(actions, fileName);
					}
					catch (Exception ex)
					{
						string message = 蝾.訧(ex);
						// Open errors whose message contains "Corrupt" are rethrown as an argument
						// error; other errors are rethrown unchanged. Both reach the outer catch.
						if (message != null && message.Contains("Corrupt"))
						{
							throw new ArgumentException("Hyperlink must be linked to a valid workbook file.");
						}
						throw;
					}
				}
				if (workbook == null)
				{
					break;
				}
				Host.訧(actions, (object)workbook);
				string target = hyperlink.SubAddress;
				// The subaddress is resolved against the first worksheet only when at least one
				// exists.
				if (target == null || workbook.Worksheets.Count <= 0)
				{
					break;
				}
				袅.訧(actions, Host.訧(actions, workbook.Worksheets[0], target, 옩.謮));
				break;
			}
			case 볪.蹃:
				await 蝾.谵(actions, Host.谵(actions, hyperlink.SubAddress));
				break;
			}
		}
		catch (Exception ex)
		{
			await 蝾.谵(actions, Host.뷱(actions, ex));
		}
	}

	internal static IHyperlink GetHyperlink(IWorksheet worksheet, int row, int column)
	{
		return ((澕)worksheet).ꏖ(row, column);
	}

	internal static 볪 GetKind(IHyperlink hyperlink)
	{
		// Null gives 볪.訧. A subaddress with a null or empty address gives 볪.蹃. Otherwise MAILTO:
		// and then HTTP:/HTTPS: are tested case-insensitively, and anything else, including a null
		// address, falls to 볪.贼.
		if (hyperlink == null)
		{
			return 볪.訧;
		}
		string address = hyperlink.Address;
		if (address != null)
		{
			address = address.ToUpper();
		}
		string subAddress = hyperlink.SubAddress;
		if (subAddress != null)
		{
			subAddress = subAddress.ToUpper();
		}
		if (subAddress != null && (address == null || address.Length <= 0))
		{
			return 볪.蹃;
		}
		if (address != null && address.StartsWith("MAILTO:"))
		{
			return 볪.谵;
		}
		if (address != null && (address.StartsWith("HTTP:") || address.StartsWith("HTTPS:")))
		{
			return 볪.謮;
		}
		return 볪.贼;
	}

	internal static string EnsureHttpPrefix(string address)
	{
		if (!string.IsNullOrEmpty(address) && !address.ToUpper().StartsWith("HTTP"))
		{
			address = address.Insert(0, "http://");
		}
		return address;
	}

	internal static string GetMailAddress(string address)
	{
		return StripSubject(address);
	}

	internal static string BuildMailTo(string address, string subject)
	{
		// Adds mailto: when it is missing and replaces any existing subject. For example, "name"
		// with "Hi" gives "mailto:name?subject=Hi", while null or empty input is returned
		// unchanged.
		if (!string.IsNullOrEmpty(address))
		{
			if (!address.ToUpper().StartsWith("MAILTO:"))
			{
				address = address.Insert(0, "mailto:");
			}
			if (!string.IsNullOrEmpty(subject))
			{
				address = StripSubject(address) + "?subject=" + subject;
			}
		}
		return address;
	}

	private static string StripSubject(string address)
	{
		if (!string.IsNullOrEmpty(address))
		{
			// The match is case-insensitive and everything from the first ?SUBJECT= onward is cut,
			// so "x?subject=y&cc=z" becomes "x".
			int index = address.ToUpper().IndexOf("?SUBJECT=");
			if (index >= 0)
			{
				address = address.Substring(0, index);
			}
		}
		return address;
	}
}
