''' <summary>
''' Helper class for use in the module.
''' </summary>
Friend Class ConnectionWizardHelper : Implements IConnectionWizardHelper
   ''' <summary>
   ''' Returns Nothing, not an empty array, so there is no URL list.
   ''' </summary>
   Public Function GetUrlList() As String() Implements IConnectionWizardHelper.GetUrlList
      Return Nothing
   End Function
End Class
