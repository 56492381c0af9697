' Stands in for the host's spreadsheet reader (PROCNASA CLS_Excel): the sheets of an .xlsx file as tables, the first row naming the columns.
Imports System.IO.Compression
Imports System.Xml.Linq

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_Excel
        Private Shared ReadOnly S As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"

        Public Shared Function GetExcelDataSet(FileName As String) As DataSet
            Dim ds As New DataSet
            Using zip As New ZipArchive(IO.File.OpenRead(FileName))
                Dim Shared_ As String() = If(zip.GetEntry("xl/sharedStrings.xml") Is Nothing, {}, XDocument.Load(zip.GetEntry("xl/sharedStrings.xml").Open()).Descendants(S + "si").Select(Function(si) String.Concat(si.Descendants(S + "t").Select(Function(t) t.Value))).ToArray)
                For Each e In zip.Entries.Where(Function(x) x.FullName.StartsWith("xl/worksheets/") AndAlso x.FullName.EndsWith(".xml")).OrderBy(Function(x) x.FullName)
                    Dim dt As DataTable = ds.Tables.Add(IO.Path.GetFileNameWithoutExtension(e.FullName))
                    For Each r In XDocument.Load(e.Open()).Descendants(S + "row")
                        Dim cells As New Dictionary(Of Integer, String)
                        For Each c In r.Elements(S + "c")
                            Dim col As Integer = CStr(c.Attribute("r")).TakeWhile(Function(ch) Char.IsLetter(ch)).Aggregate(0, Function(n, ch) n * 26 + AscW(Char.ToUpperInvariant(ch)) - 64) - 1
                            cells(col) = If(CStr(c.Attribute("t")) = "s", Shared_(CInt(c.Element(S + "v").Value)), If(CStr(c.Attribute("t")) = "inlineStr", String.Concat(c.Descendants(S + "t").Select(Function(t) t.Value)), c.Element(S + "v")?.Value))
                        Next
                        If dt.Columns.Count = 0 Then
                            For i As Integer = 0 To If(cells.Count = 0, -1, cells.Keys.Max)
                                dt.Columns.Add(If(cells.ContainsKey(i), cells(i), "F" & (i + 1)))
                            Next
                        Else
                            dt.Rows.Add(Enumerable.Range(0, dt.Columns.Count).Select(Function(i) If(cells.ContainsKey(i), CObj(cells(i)), DBNull.Value)).ToArray)
                        End If
                    Next
                Next
            End Using
            Return ds
        End Function
    End Class
End Namespace
