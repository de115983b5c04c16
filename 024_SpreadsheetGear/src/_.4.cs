/*
 * An abstract subclass of 塠 whose 眎 flag is always true, whose 砕 returns 낖.謮, and whose 礜
 * completes with true. Its async 稣 runs the base step first, then may call 鉟 twice with a
 * preparation step between them; 笪 and 簱 pass their work to helpers returned by 謮().
 */
using System;
using System.Threading.Tasks;

internal abstract class 奧 : 塠
{
	internal override bool 眎
	{
		get
		{
			return true;
		}
	}

	internal 奧(棐 owner, 躯 settings)
		: base(owner, settings)
	{
	}

	internal override 낖 砕(鼟 options)
	{
		return 낖.謮;
	}

	internal override Task<bool> 礜(虷 context, 鼟 options)
	{
		return 蝾.訧(true);
	}

	internal override async Task<坙> 稣(虷 context, 鼟 options)
	{
		坙 result = await 蝾.謮(context, base.稣(context, options));
		襨 target = 訧(context);
		// With no target, or when neither 遑 nor 贼 holds, the base result is returned unchanged.
		if (target == null || (!遑() && !贼()))
		{
			return result;
		}
		Tuple<bool, 坙> outcome = await 蝾.謮(context, 訧().鉟(context, target, options, null, false));
		result = outcome.Item2;
		// A true first item ends the work, with the second item as the result.
		if (outcome.Item1)
		{
			return result;
		}
		if (!await 蝾.謮(context, 酘().谵(context)))
		{
			return result;
		}
		// An option value of 2 skips the preparation and the second 鉟 call.
		if (options.酘() == 2)
		{
			if (遑() && ((坙)this).訧().AllowChartExplorer)
			{
				訧("ChartExplorer");
			}
			return result;
		}
		꺈 scheme = 꺈.谵;
		궁 kind = 궁.訧;
		긜 flags = 긜.謮 | 긜.谵;
		await 蝾.謮(context, 謮().訧(context, target, options.贼(), options.谵(), scheme, kind, flags));
		if (贼())
		{
			await 蝾.謮(context, 謮().謮(context, target));
		}
		// Unlike the first call, which passed null and false, this one passes this instance and
		// true.
		outcome = await 蝾.謮(context, 訧().鉟(context, target, options, this, true));
		return outcome.Item2;
	}

	internal override async Task<坙> 笪(虷 context, 鼟 options)
	{
		坙 result = await 蝾.謮(context, base.笪(context, options));
		襨 target = 訧(context);
		if (target == null)
		{
			await 蝾.谵(context, 謮().訧(context, target));
		}
		else if (await 蝾.謮(context, 謮().謮(context, target)))
		{
			options.訧(true);
		}
		return result;
	}

	internal override async Task 簱(虷 context, bool suppress)
	{
		// When suppress is true, nothing runs.
		if (!suppress)
		{
			await 蝾.谵(context, 謮().訧(context, null));
		}
	}
}
