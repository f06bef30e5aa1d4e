''' <summary>
''' Utility class to map database provider type name (e.g. "DateTimeOffset")
''' into a <see cref="DbType"/> enumeration value.
''' </summary>
''' <remarks>
''' This class is meant to be unique per provider since each database (or at least most)
''' specify different type names. You can use a common type helper for several providers
''' by merging their maps into a single dictionary.
''' </remarks>
Public MustInherit Class DbTypeHelper
    ''' <summary>
    ''' Null until the first GetDbType call on this instance. Each instance builds and keeps its own
    ''' map.
    ''' </summary>
    Private TypeMap As Dictionary(Of String, DbType)

    ''' <summary>
    ''' Gets the set of (provider-specific) type name to (non-provider-specific)
    ''' <see cref="DbType"/> mappings. This data would generally be a constant in a derived class.
    ''' </summary>
    ''' <returns>
    ''' A dictionary keyed on the provider's data type identifier (string),
    ''' containing the matching <see cref="DbType"/> equivalent to the data type.
    ''' </returns>
    Protected MustOverride Function GetTypeMap() As Dictionary(Of String, DbType)

    ''' <summary>
    ''' Gets the non-provider-specific <see cref="DbType"/> for a provider-specific
    ''' type name value.
    ''' </summary>
    ''' <param name="typeName">Type name used by the provider.</param>
    ''' <returns><see cref="DbType"/> best approximating the named type.</returns>
    Public Function GetDbType(ByVal typeName As String) As DbType
        ' GetTypeMap runs once per instance on the first lookup. After that the same dictionary is
        ' reused.
        If Me.TypeMap Is Nothing Then
            ' Perform lazy-loading on the type map for performance.
            Me.TypeMap = Me.GetTypeMap()
        End If

        ' Search for mapping.
        Dim value As DbType = DbType.Object
        ' Lookup uses the default string comparer, so a key must match exactly, including case and
        ' any precision suffix. A null typeName makes TryGetValue throw.
        If Me.TypeMap.TryGetValue(typeName, value) Then
            Return value
        Else
            ' Unmapped names get Object, the same value some maps assign on purpose, so callers
            ' cannot tell the two cases apart.
            Return DbType.[Object]
        End If
    End Function

End Class
