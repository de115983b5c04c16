/*
 * Stores a device and mode for an owner, and scales integers by per-axis factors taken from the
 * device in Set.
 */
using System;

internal class DeviceScale
{
	private readonly 瘫 owner;

	private 쭌 mode;

	private 嘊 device;

	private double horizontalScale;
    private double verticalScale;

	internal DeviceScale(瘫 A_0)
	{
		owner = A_0;
		mode = 쭌.訧;
	}

	internal 嘊 GetDevice()
	{
		return device;
	}

	internal 쭌 GetMode()
	{
		return mode;
	}

	internal void Reset()
	{
		device = null;
		mode = 쭌.訧;
	}

	internal void Set(嘊 A_0, 쭌 A_1)
	{
		device = A_0;
		mode = A_1;
		// A device value of 2880 gives a factor of 2.0, so ToHorizontal(100) returns 200.
		this.horizontalScale = (double)A_0.鍦() / 1440d;
		this.verticalScale = (double)A_0.鉟() / 1440d;
	}

	internal int ToHorizontal(int A_0)
	{
		// Until Set runs the factor is 0, so every result is 0. Math.Round rounds halves to even,
		// so 2.5 becomes 2.
		return (int)Math.Round(A_0 * this.horizontalScale);
	}

	internal int ToVertical(int A_0)
	{
		return (int)Math.Round(A_0 * this.verticalScale);
	}
}
