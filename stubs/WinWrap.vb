' Stand-in for the WinWrap Basic engine (WinWrap.Basic.BasicNoUIObj), which can't be had and is not
' rebuilt. The engine is licensed by its Secret; the project's Secret (a zero GUID) is no licence
' and no key is made, so Initialize raises an error and no formula is ever evaluated.

Namespace WinWrap.Basic

    Public Class BasicNoUIObj

        Public Class BasicError
            Public ReadOnly Property Description As String = ""
        End Class

        Public Property Secret As Guid
        Public Property EventMode As Boolean
        Public Property Code As String = ""
        Public Property Run As Boolean
        Public ReadOnly Property [Error] As New BasicError

        Public Sub Initialize()
            Throw New InvalidOperationException("The WinWrap Basic engine has no licence: Secret " & Secret.ToString() & " is no key, so no formula can be evaluated.")
        End Sub

        Public Sub AddExtension(ByVal extension As String, ByVal value As Object)
        End Sub

        Public Function SyntaxCheck() As Boolean
            Return False
        End Function

        Public Function Evaluate(ByVal expression As String) As Object
            Return Nothing
        End Function

        Public Sub Shutdown()
        End Sub

        Public Sub Disconnect()
        End Sub

    End Class

End Namespace
