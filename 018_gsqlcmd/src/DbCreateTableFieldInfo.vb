''' <summary>
''' Holds one column's description for table creation: the data type text, the field name and the
''' identity, primary key and row-guid flags exposed through IDbCreateTableFieldInfo. Each is a
''' plain get/set property over a private field, with no validation.
''' </summary>
Public Class DbCreateTableFieldInfo
  Implements IDbCreateTableFieldInfo

#Region "CreateTable Class Members"
  Private _DataType As String

  Public Property DataType() As String Implements IDbCreateTableFieldInfo.DataType
    Get
      Return _DataType
    End Get
    Set(ByVal value As String)
      _DataType = value
    End Set
  End Property


  Private _FieldName As String

  Public Property FieldName() As String Implements IDbCreateTableFieldInfo.FieldName
    Get
      Return _FieldName
    End Get
    Set(ByVal value As String)
      _FieldName = value
    End Set
  End Property


  Private _IsIdentity As Boolean

  Public Property IsIdentity() As Boolean Implements IDbCreateTableFieldInfo.IsIdentity
    Get
      Return _IsIdentity
    End Get
    Set(ByVal value As Boolean)
      _IsIdentity = value
    End Set
  End Property


  Private _IsPrimaryKey As Boolean

  Public Property IsPrimaryKey() As Boolean Implements IDbCreateTableFieldInfo.IsPrimaryKey
    Get
      Return _IsPrimaryKey
    End Get
    Set(ByVal value As Boolean)
      _IsPrimaryKey = value
    End Set
  End Property


  Private _IsRowGuidCol As Boolean

  Public Property IsRowGuidCol() As Boolean Implements IDbCreateTableFieldInfo.IsRowGuidCol
    Get
      Return _IsRowGuidCol
    End Get
    Set(ByVal value As Boolean)
      _IsRowGuidCol = value
    End Set
  End Property


  Private _SystemType As Type

  ''' <summary>
  ''' SystemType is the only property outside IDbCreateTableFieldInfo, so code that sees the object
  ''' only through that interface cannot read it.
  ''' </summary>
  Public Property SystemType() As Type
    Get
      Return _SystemType
    End Get
    Set(ByVal value As Type)
      _SystemType = value
    End Set
  End Property

#End Region

End Class
