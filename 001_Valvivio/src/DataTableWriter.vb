' Writes a DataTable to a TextWriter as comma-separated text, one line per row, with every data
' field wrapped in double quotes. The three-argument WriteDataTable gets headers from GetHeaders
' and passes them to the four-argument overload, which writes the header line, then the rows, then
' flushes.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Data

Public Class DataTableWriter
	Private Shared Function GetHeaders(sourceTable As DataTable) As IEnumerable(Of String)
		Dim headers As IEnumerable(Of String)

		Select Case sourceTable.TableName

			Case "CumulativeHours"
				headers = {Utils.GetResource("PersonName"), CStr(ResourceTools.LocalizationExtension.GetResource("DirectionIn", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DirectionOut", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("Timehhmm", Nothing))}

			Case "PeopleInformation"
				headers = {Utils.GetResource("PersonName"), CStr(ResourceTools.LocalizationExtension.GetResource("PersonType", Nothing)), Utils.GetResource("Site"), Utils.GetResource("Credential"), CStr(ResourceTools.LocalizationExtension.GetResource("CredentialType", Nothing))}

			' Unnamed tables use column captions, quoted like data; the two named tables use
			' localized headers that are left unquoted.
			Case Else
				headers = sourceTable.Columns.OfType(Of DataColumn)().[Select](Function(column) ReplaceQuotes(column.Caption))
		End Select

		Return headers
	End Function
	Public Shared Sub WriteDataTable(sourceTable As DataTable, writer As System.IO.TextWriter, includeHeaders As Boolean)
		Dim headerValues As IEnumerable(Of String) = Nothing
		If includeHeaders Then
			headerValues = GetHeaders(sourceTable)
		End If

		WriteDataTable(sourceTable, writer, includeHeaders, headerValues)
	End Sub

	Public Shared Sub WriteDataTable(sourceTable As DataTable, writer As System.IO.TextWriter, includeHeaders As Boolean, headerValues As IEnumerable(Of String))
		If includeHeaders Then
			' When includeHeaders is True, headerValues must not be Nothing, because String.Join
			' throws on it.
			writer.WriteLine(String.Join(",", headerValues))
		End If

		Dim items As IEnumerable(Of String) = Nothing
		For Each row As DataRow In sourceTable.Rows
			' A DBNull field becomes an empty quoted value, since its ToString returns an empty
			' string.
			items = row.ItemArray.[Select](Function(obj) ReplaceQuotes(obj.ToString()))
			writer.WriteLine(String.Join(",", items))
		Next

		writer.Flush()
	End Sub

	Public Shared Function ReplaceQuotes(ByVal value As String) As String
		' Inner quotes are doubled, so He said "hi" becomes "He said ""hi""" and keeps any commas
		' inside one field.
		Return Chr(34) + value.Replace(Chr(34), Chr(34) + Chr(34)) + Chr(34)
	End Function
End Class
