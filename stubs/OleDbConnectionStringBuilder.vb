' Stand-in for System.Data.OleDb.OleDbConnectionStringBuilder, which Mono does not implement (its
' constructors throw NotImplementedException). It is compiled into the program, and the compiler
' takes it in place of the framework's class. The parsing is DbConnectionStringBuilder's.
Namespace Global.System.Data.OleDb
    Public Class OleDbConnectionStringBuilder
        Inherits System.Data.Common.DbConnectionStringBuilder

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property Provider() As String
            Get
                Return Valor("Provider")
            End Get
            Set(ByVal value As String)
                Me("Provider") = value
            End Set
        End Property

        Public Property DataSource() As String
            Get
                Return Valor("Data Source")
            End Get
            Set(ByVal value As String)
                Me("Data Source") = value
            End Set
        End Property

        Private Function Valor(ByVal sClave As String) As String
            Dim oValor As Object = Nothing
            If TryGetValue(sClave, oValor) Then Return CStr(oValor)
            Return ""
        End Function
    End Class
End Namespace
