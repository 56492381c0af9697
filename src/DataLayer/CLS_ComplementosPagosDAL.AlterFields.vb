' Widens three payment columns of a book's header table to NVARCHAR(MAX) by building one T-SQL
' batch and running it against ConnectionString. Each column gets its own guard, so a column that
' already has MAX length is left untouched.
Imports LORVAVEX.MINETRA.CoreFoundation.DO
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK

Namespace DataLayer
Partial Public Class CLS_ComplementosPagosDAL
    Inherits CLS_BaseDataObject

    Public Sub AlterFieldsPagos()

        Try

            ' The table name comes from BookName2 and is placed into the SQL text as is, unquoted.
            Dim sTableName = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName(BookName2.ToString())
            Dim sbScript = New Text.StringBuilder()
            Dim sField = FieldName2.CadPago()
            ' SQL Server reports CHARACTER_MAXIMUM_LENGTH as -1 for MAX types, so this guard is
            ' false once the column is widened.
            sbScript.AppendLine($"IF NOT EXISTS(SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '{sTableName}' AND COLUMN_NAME = '{sField}' AND CHARACTER_MAXIMUM_LENGTH = -1)")
            sbScript.AppendLine($"BEGIN")
            sbScript.AppendLine($"    ALTER TABLE {sTableName} ALTER COLUMN {sField} NVARCHAR(MAX)")
            sbScript.AppendLine($"END")

            sField = FieldName2.CertPago()
            sbScript.AppendLine($"IF NOT EXISTS(SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '{sTableName}' AND COLUMN_NAME = '{sField}' AND CHARACTER_MAXIMUM_LENGTH = -1)")
            sbScript.AppendLine($"BEGIN")
            sbScript.AppendLine($"    ALTER TABLE {sTableName} ALTER COLUMN {sField} NVARCHAR(MAX)")
            sbScript.AppendLine($"END")

            sField = FieldName2.SelloPago()
            sbScript.AppendLine($"IF NOT EXISTS(SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '{sTableName}' AND COLUMN_NAME = '{sField}' AND CHARACTER_MAXIMUM_LENGTH = -1)")
            sbScript.AppendLine($"BEGIN")
            sbScript.AppendLine($"    ALTER TABLE {sTableName} ALTER COLUMN {sField} NVARCHAR(MAX)")
            sbScript.AppendLine($"END")

            Trace.WriteLine(sbScript.ToString())
            ' All three guarded ALTERs go to the server as one batch in a single call.
            PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(sbScript.ToString(), ConnectionString, 9999)

        Catch
            ' A bare Throw rethrows with the original stack trace intact.
            Throw
        End Try
    End Sub

End Class
End Namespace
