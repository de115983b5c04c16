/// <summary>
/// simple class to weed more meaningful error information out of the Excel stream
/// </summary>
public class IngestionError
{ 
    public IngestionError(string SheetName, RangeEither ErrorLocation, string ErrorText)
    {
        _worksheet = SheetName;
        _locationOfError = ErrorLocation;
        _description = ErrorText;
    }
    private string _worksheet;
    public string Worksheet
    {
        get { return _worksheet; }
    }
    private RangeEither _locationOfError;
    public RangeEither LocationOfError
    {
        get { return _locationOfError; }
    }
    private string _description;
    public string Description
    {
        get { return _description; }
    }
    public string Name { get; set; }
    public string CellReference { get; set; }
    public string Formula { get; set; }
}
