''' <summary>
''' Callback type that takes no arguments and returns nothing.
''' </summary>
Friend Delegate Sub UpdateExcelDelegate()
