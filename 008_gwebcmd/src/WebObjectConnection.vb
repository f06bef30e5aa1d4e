Imports System.ComponentModel

''' <summary>Connection information.</summary>
Public Class WebObjectConnection
   Implements INotifyPropertyChanged

   ''' <summary>
   ''' Holds the settings for reaching a web service, such as its address, authentication values,
   ''' request headers and a timeout, and lets bound listeners follow changes to them. Every setter
   ''' compares the incoming value with its backing field. Only when they differ does it store the
   ''' value and then call NotifyPropertyChanged with the property's name as a literal string.
   ''' Because the value is stored first, handlers already read the new value. No setter validates
   ''' its input, so null strings and any integer are accepted.
   ''' </summary>
   Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

   ''' <summary>
   ''' Builds the event arguments only when at least one handler is attached.
   ''' </summary>
   Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
      ' PropertyChangedEvent is the backing delegate field VB generates for the event. Testing it
      ' skips allocating PropertyChangedEventArgs when no handler is attached.
      If PropertyChangedEvent Is Nothing Then Exit Sub
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
   End Sub

   Private _ServiceUrl As String
   Public Property ServiceUrl As String
      Get
         Return Me._ServiceUrl
      End Get
      Set(ByVal value As String)
         ' VB's <> treats Nothing and "" as equal, so changing between them raises no event.
         ' The other string properties compare ordinally, so for them it does.
         If Me._ServiceUrl <> value Then
            Me._ServiceUrl = value
            ' The literal must match the property name exactly, because binding listeners find the
            ' property by this string. Renaming the property without updating it silently stops
            ' notifications.
            Me.NotifyPropertyChanged("ServiceUrl")
         End If
      End Set
   End Property

   Private _HasMetadata As Boolean
   Public Property HasMetadata As Boolean
      Get
         Return Me._HasMetadata
      End Get
      Set(ByVal value As Boolean)
         If Me._HasMetadata <> value Then
            Me._HasMetadata = value
            Me.NotifyPropertyChanged("HasMetadata")
         End If
      End Set
   End Property

   Private _AuthProvider As String
   Public Property AuthProvider As String
      Get
         Return Me._AuthProvider
      End Get
      Set(ByVal value As String)
         ' Ordinal comparison counts a change of letter case as a change. Unlike the ServiceUrl
         ' check, it also treats Nothing and an empty string as different values.
         If Not String.Equals(Me._AuthProvider, value, StringComparison.Ordinal) Then
            Me._AuthProvider = value
            Me.NotifyPropertyChanged("AuthProvider")
         End If
      End Set
   End Property

   Private _Scope As String
   Public Property Scope As String
      Get
         Return Me._Scope
      End Get
      Set(ByVal value As String)
         If Not String.Equals(Me._Scope, value, StringComparison.Ordinal) Then
            Me._Scope = value
            Me.NotifyPropertyChanged("Scope")
         End If
      End Set
   End Property

   Private _AuthData As String
   Public Property AuthData As String
      Get
         Return Me._AuthData
      End Get
      Set(ByVal value As String)
         ' Raises PropertyChanged only for an ordinal change of value.
         If Not String.Equals(Me._AuthData, value, StringComparison.Ordinal) Then
            Me._AuthData = value
            Me.NotifyPropertyChanged("AuthData")
         End If
      End Set
   End Property

   Private _Accept As String
   Public Property Accept As String
      Get
         Return Me._Accept
      End Get
      Set(ByVal value As String)
         If Not String.Equals(Me._Accept, value, StringComparison.Ordinal) Then
            Me._Accept = value
            Me.NotifyPropertyChanged("Accept")
         End If
      End Set
   End Property

   Private _UserAgent As String
   Public Property UserAgent As String
      Get
         Return Me._UserAgent
      End Get
      Set(ByVal value As String)
         If Not String.Equals(Me._UserAgent, value, StringComparison.Ordinal) Then
            Me._UserAgent = value
            Me.NotifyPropertyChanged("UserAgent")
         End If
      End Set
   End Property

   Private _Timeout As Integer
   ''' <summary>
   ''' No range check is made here, so zero or a negative number is stored and reported like any
   ''' other value.
   ''' </summary>
   Public Property Timeout As Integer
      Get
         Return Me._Timeout
      End Get
      Set(ByVal value As System.Int32)
         ' Raises PropertyChanged only for an actual change of value.
         If Me._Timeout <> value Then
            Me._Timeout = value
            Me.NotifyPropertyChanged("Timeout")
         End If
      End Set
   End Property

End Class
