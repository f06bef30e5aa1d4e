''' <summary>
''' Supplies the list of URLs offered by the connection wizard.
''' </summary>
Public Interface IConnectionWizardHelper

    Function GetUrlList() As String()

End Interface
