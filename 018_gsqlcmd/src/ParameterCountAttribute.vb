''' <summary>
''' Gives the minimum and maximum number of command-line parameters that a mode accepts, the
''' program path counting as the first one. Read by CommandLine.GetParamCountAttribute.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
Friend NotInheritable Class ParameterCountAttribute
    Inherits Attribute

    Public Sub New(ByVal min As Integer, ByVal max As Integer)
        MinCount = min
        MaxCount = max
    End Sub

    Friend ReadOnly Property MinCount As Integer

    Friend ReadOnly Property MaxCount As Integer

End Class
