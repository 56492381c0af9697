' Makes sure the database has the bulk-insert stored procedure whose script is kept as a project
' resource. It first checks sysobjects for the name. If the name exists, it rewrites the script's
' CREATE into ALTER, then runs the script with the globally configured connection string.
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Text

Namespace DataLayer
    Public Class CLS_DefaultProceduresDAL

#Region "Attributes"
        Private _ConnectionString As String
#End Region

#Region "Propierties"
        Public Property ConnectionString() As String
            Get
                Return _ConnectionString
            End Get
            Set(ByVal value As String)
                _ConnectionString = value
            End Set
        End Property
#End Region

#Region "Methods"


#Region "Especiales"

        Public Sub New()
            ' Unlike the other data class, this reads CONFIG without a Nothing check, so the
            ' global configuration must be loaded before construction.
            ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
        End Sub

        Public Sub VerifyBulkUploadProcedure()
            Dim SPDeclaration = My.Resources.SP_BulkInsertToTables

            If IsStoredProcedureExists("SP_BULKINSERTTOTABLES") Then
                ' Replace is case-sensitive and changes every occurrence, so the script must spell
                ' the header exactly "CREATE PROCEDURE".
                SPDeclaration = SPDeclaration.Replace("CREATE PROCEDURE", "ALTER PROCEDURE")
            End If

            SqlHelper.ExecuteNonQuery(SPDeclaration, ConnectionString)
        End Sub

#End Region

#Region "Generales"
        ''' <summary>
        ''' Returns True when sysobjects holds any object with that name, of any object type; single
        ''' quotes are doubled, so a name such as O'x is sent as O''x. The 1 or 0 from the batch
        ''' becomes the Boolean.
        ''' </summary>
        Private Function IsStoredProcedureExists(ByVal storeProcedureName As String) As Boolean
            Try
                Dim SQLString As New StringBuilder
                SQLString.AppendLine("IF EXISTS (SELECT * FROM sysobjects WHERE name='" & Replace(storeProcedureName, "'", "''") & "') BEGIN")
                SQLString.AppendLine("SELECT 1")
                SQLString.AppendLine("END")
                SQLString.AppendLine("ELSE BEGIN")
                SQLString.AppendLine("SELECT 0")
                SQLString.AppendLine("END")
                Return Convert.ToBoolean(SqlHelper.ExecuteScalar(SQLString.ToString, ConnectionString))
            Catch ex As Exception
                Throw New Exception(String.Format("IsStoredProcedureExists: {0}", ex.Message))
            End Try
        End Function


#End Region


#End Region

    End Class
End Namespace
