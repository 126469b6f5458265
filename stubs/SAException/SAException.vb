' Stand-in for the SAException assembly: the exceptions that SAWrapper throws. Not the real library.
Namespace SAException

    ' The wrapper's failure, carrying the SAapplication.Exceptions value that says what failed.
    Public Class SAWrapperException
        Inherits System.Exception

        Private ReadOnly m_code As [Enum]

        Public Sub New(ByVal code As [Enum])
            Me.New(code, Nothing)
        End Sub

        Public Sub New(ByVal code As [Enum], ByVal inner As System.Exception)
            MyBase.New("SAWrapper error " & code.ToString() & " (" & Convert.ToInt32(code) & ")", inner)
            m_code = code
        End Sub

        Public ReadOnly Property Code() As [Enum]
            Get
                Return m_code
            End Get
        End Property
    End Class

    ' A report that failed, in LibNet mode.
    Public Class SAReportException
        Inherits System.Exception

        Public Sub New(ByVal inner As System.Exception)
            MyBase.New("Report failed: " & inner.Message, inner)
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
