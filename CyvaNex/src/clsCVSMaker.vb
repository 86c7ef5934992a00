Option Strict Off
Option Explicit On 
Imports System.Web

''' <summary>
''' Each method writes one download into the given response and then calls End on it, so the caller
''' cannot add anything to that response after the call returns.
''' </summary>
Public Class clsCVSMaker
    Public Function HTMLTable2ExcelCVS(ByVal sHTML As String, ByRef hResponse As HttpResponse, Optional ByVal sFilename As String = "ExportedData.csv")

        ' Commas inside cell text are dropped first so they cannot split a cell, then each cell
        ' boundary becomes a comma and each row end a line break; only upper-case TD and TR tags
        ' match. For example, <TR><TD>1,000</TD><TD>a</TD></TR> ends as 1000,a followed by CRLF
        ' once the loop below strips the tags.
        sHTML = sHTML.Replace(",", "").Replace("</TD><TD", ",<TD").Replace(vbCr, "").Replace(vbCrLf, "").Replace("</TR>", vbCrLf).Replace("&nbsp;", "")

        Dim iStartTagStart As Integer = sHTML.IndexOf("<")

        ' Each pass removes every copy of the first tag left in the text, so the loop runs once
        ' per distinct tag text. A '<' with no later '>' gives a negative length, and Substring
        ' then throws.
        While iStartTagStart >= 0
            Dim iStartTagEnd As Integer = sHTML.IndexOf(">", iStartTagStart)
            Dim sStartTag As String = sHTML.Substring(iStartTagStart, iStartTagEnd - iStartTagStart + 1)
            sHTML = sHTML.Replace(sStartTag, "")
            iStartTagStart = sHTML.IndexOf("<")
        End While

        hResponse.ContentType = "application/excel"
        hResponse.AddHeader("content-disposition", "attachment; filename=" & sFilename)
        hResponse.Write(sHTML)
        hResponse.Flush()
        ' Any exception raised by End is caught and dropped here, unlike in the other two methods.
        Try : hResponse.End() : Catch ex As Exception : End Try

    End Function

    Public Function DataGrid2Excel(ByRef dg As System.Web.UI.WebControls.DataGrid, ByRef hResponse As HttpResponse, Optional ByVal sFilename As String = "ExportedData.xls")
        ' Clear drops anything buffered earlier, so the file holds only the grid's rendered HTML
        ' table, which Excel opens as a sheet.
        hResponse.Clear()
        hResponse.Buffer = True
        hResponse.ContentType = "application/vnd.ms-excel"
        ' Only this method quotes the file name, so a name with spaces stays whole in the header.
        hResponse.AddHeader("Content-Disposition", "attachment; filename=" & """" & sFilename & """")
        hResponse.ContentEncoding = System.Text.Encoding.UTF7
        hResponse.Charset = ""
        Dim stringWrite As New System.IO.StringWriter
        Dim htmlWrite As New System.Web.UI.HtmlTextWriter(stringWrite)

        dg.RenderControl(htmlWrite)

        hResponse.Write(stringWrite.ToString())
        hResponse.Flush()
        hResponse.End()
    End Function

    Public Function DataSet2Excel(ByRef ds As DataSet, ByRef hResponse As HttpResponse, Optional ByVal sFilename As String = "ExportedData.xls")
        Dim s As String = ExcelUtil.WorkbookEngine.CreateWorkbook(ds)

        hResponse.ContentType = "application/vnd.ms-excel"
        hResponse.AddHeader("content-disposition", "attachment; filename=" & sFilename)
        hResponse.Charset = ""
        hResponse.Write(s)
        hResponse.Flush()
        hResponse.End()
    End Function

End Class
