/// <summary>
/// Abstract hook whose derived types receive a NameBuilderContext to initialize.
/// </summary>
internal abstract class MeasurerInitializer
{
	protected MeasurerInitializer()
	{
	}

	internal abstract void Initialize(NameBuilderContext measurer);
}
