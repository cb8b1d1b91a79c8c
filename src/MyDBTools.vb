Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Global.MyDBTools
    Public Class DBBaseTool
        '查詢使用的參數集合
        Public Class ParameterCollection
            Inherits List(Of DbParameter)
        End Class

        '應用程式設定檔(Web.config)中名為MyDBTools的連線字串
        Protected Shared ReadOnly Property ConnectionString() As String
            Get
                ' This is read on each access. When no MyDBTools entry exists, the indexer gives
                ' Nothing and this line throws NullReferenceException.
                Return ConfigurationManager.ConnectionStrings("MyDBTools").ConnectionString
            End Get
        End Property
    End Class

    Public Class DBSQLTool
        Inherits DBBaseTool

        Public Shared Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parType As SqlDbType) As SqlParameter
            ' The type is set explicitly, so SqlClient does not infer it from parValue.
            Dim objParam As New SqlParameter(parName, parType)
            objParam.Value = parValue
            Return objParam
        End Function

        Public Shared Function GetDBTable(ByVal parSQL As String, Optional ByVal parParams As ParameterCollection = Nothing) As DataTable
            Dim dtbData As New DataTable
            ' Fill opens the closed connection and closes it again. Using disposes both the
            ' connection and the command even when Fill throws.
            Using cnnDB As New SqlConnection(ConnectionString), cmdDB As New SqlCommand(parSQL, cnnDB)
                If parParams IsNot Nothing Then
                    ' Each SqlParameter stays owned by this command, so reusing one
                    ' ParameterCollection for another call throws ArgumentException when the
                    ' parameters are added again.
                    cmdDB.Parameters.AddRange(parParams.ToArray)
                End If
                Using adpDB As New SqlDataAdapter(cmdDB)
                    adpDB.Fill(dtbData)
                End Using
            End Using
            Return dtbData
        End Function
    End Class
End Namespace
