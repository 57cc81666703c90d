' Carries one result as a mutable record: a success flag, a text message and an integer action
' code, each read and set through a plain property.
Imports Microsoft.VisualBasic

Public Class ResultsData

    Private _Status As Boolean
    Private _ResultText As String
    ''' <summary>
    ''' Explicitly starts at zero, so a new instance reports action 0 until a caller assigns another
    ''' code.
    ''' </summary>
    Private _Action As Integer = 0

    Public Property Action() As Integer
        Get
            Return Me._Action
        End Get
        Set(ByVal value As Integer)
            Me._Action = value
        End Set
    End Property

    Public Property Status() As Boolean
        Get
            Return Me._Status
        End Get
        Set(ByVal value As Boolean)
            Me._Status = value
        End Set
    End Property

    Public Property ResultText() As String
        Get
            Return Me._ResultText
        End Get
        Set(ByVal value As String)
            Me._ResultText = value
        End Set
    End Property

    ''' <summary>
    ''' Sets nothing itself, so Status starts False and ResultText starts Nothing.
    ''' </summary>
    Sub New()
    End Sub

End Class
