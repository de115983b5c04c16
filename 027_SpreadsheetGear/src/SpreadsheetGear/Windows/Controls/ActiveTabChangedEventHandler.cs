using System;


namespace SpreadsheetGear.Windows.Controls {

    /// <include file='..\SpreadsheetGear.Shared\CookedDoc.xml' path='Help/Controls/Workbook/Delegates/ActiveTabChangedEventHandler/'/>
    public delegate void ActiveTabChangedEventHandler(Object sender, ActiveTabChangedEventArgs e);

}
