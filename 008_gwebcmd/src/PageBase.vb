''' <summary>
''' Holds a page's database connection data and two status flags, plus delegate fields that outside
''' code assigns so the page can call back into it; changing either flag invokes UpdateButtons.
''' Subclasses override AutoResize, Confirm and Reload, whose defaults do nothing or return True.
''' </summary>
Public Class PageBase


    Private _ConnectionData As DbConnectionData

    ' Event Bubbling
    Friend UpdateButtons As Action
    Friend ExecuteScript As Action
    Friend ShowHelp As Action

    Friend Property ConnectionData() As DbConnectionData
        Get
            Return Me._ConnectionData
        End Get
        Set(ByVal value As DbConnectionData)
            Me._ConnectionData = value
        End Set
    End Property

    Private _StepComplete As Boolean = False
    Friend Property StepComplete() As Boolean
        Get
            Return Me._StepComplete
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change stores the value and notifies, so assigning the same value again
            ' raises no UpdateButtons call.
            If Me._StepComplete <> value Then
                Me._StepComplete = value

                ' The delegate stays Nothing until assigned, so setting the flag before wiring
                ' only stores it.
                If Not Me.UpdateButtons Is Nothing Then
                    Me.UpdateButtons.Invoke()
                End If
            End If
        End Set
    End Property

    Private _HasNextStep As Boolean = True
    Friend Property HasNextStep() As Boolean
        Get
            Return Me._HasNextStep
        End Get
        Set(ByVal value As Boolean)
            If Me._HasNextStep <> value Then
                Me._HasNextStep = value

                If Not Me.UpdateButtons Is Nothing Then
                    Me.UpdateButtons.Invoke()
                End If
            End If
        End Set
    End Property

    Friend Overridable Sub AutoResize()

    End Sub

    Friend Overridable Function Confirm() As Boolean
        Return True
    End Function

    Friend Overridable Sub Reload()

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
