Option Strict Off
Option Explicit On 
Imports System.Web
''' <summary>
''' Builds one HTML document of styled tables and sends it as an .XLS attachment, which spreadsheet
''' programs open as a sheet.
''' </summary>
Public Class clsExcel

    Dim PageArr As New ArrayList()
    Dim iCurrentCnt As Integer = 0
    ''' <summary>
    ''' Holds scratch text for the current cell and is shared by every DownloadExcel call on the
    ''' same instance.
    ''' </summary>
    Dim strTemp As String
    Private Function GetPagebox(ByVal iPgHight As Integer, ByVal iPgWidth As Integer) As sharpPDF.Elements.rectangleElement
        Return New sharpPDF.Elements.rectangleElement(10, iPgHight - 10, iPgWidth - 10, 10, sharpPDF.pdfColor.LightBlue, sharpPDF.pdfColor.White)
    End Function
    ''' <summary>
    ''' Strings have apostrophes doubled, are trimmed, get one pass of double-space collapsing (four
    ''' spaces become two) and lose non-breaking spaces. Dates become MM/dd/yyyy, and DBNull becomes
    ''' empty.
    ''' </summary>
    Private Function chkNull(ByVal obj As Object) As String
        If (Not obj Is DBNull.Value) AndAlso obj.GetType().FullName = "System.String" Then
            Return CStr(obj).Replace("'", "''").Trim.Replace("  ", " ").Replace(Chr(160), "")
        ElseIf (Not obj Is DBNull.Value) AndAlso obj.GetType().FullName = "System.DateTime" Then
            Return Format(CDate(obj), "MM/dd/yyyy")
        ElseIf Not obj Is DBNull.Value Then
            Return CStr(obj).Trim.Replace("  ", " ").Replace(Chr(160), "")
        Else
            Return ""
        End If
    End Function
    Public Sub DownloadExcel(ByRef objResponse As HttpResponse, ByVal sReportTitle As String, ByVal arLabels() As String, ByVal sReportSubTitle As String, ByRef dt As Data.DataTable, ByVal arAttributes(,) As Integer)
        ' The array has two slots with the second left Nothing, so the loop below stops after the
        ' single table.
        Dim dtArray(1) As Data.DataTable
        dtArray(0) = dt
        DownloadExcel(objResponse, sReportTitle, arLabels, sReportSubTitle, dtArray, arAttributes)
    End Sub
    ''' <summary>
    ''' In arAttributes, row 0 holds column widths (0 or less means 50), row 1 flags columns to
    ''' total and row 2 flags yes/no columns. Its columns run across all tables, offset by iStart.
    ''' </summary>
    Public Sub DownloadExcel(ByRef objResponse As HttpResponse, ByVal sReportTitle As String, ByVal arLabels() As String, ByVal sReportSubTitle As String, ByRef dtArray() As Data.DataTable, ByVal arAttributes(,) As Integer)
        Dim FinalHTML As String = "", dt As Data.DataTable, dColumnWidth As Integer, dTotal() As Double, iStart As Integer = 0
        Dim i As Integer, j As Integer

        ' The style block defines the classes used by every cell below.
        FinalHTML &= "<style type=text/css>" & vbCrLf
        FinalHTML &= ".HRLine{text-align:left;height:3px;color:#323499;background-color:#323499;}" & vbCrLf
        FinalHTML &= ".ELLEDORLabel{text-align:left;background-color:white;color:#021160;font-family:Arial;font-size: 12px;font-weight:bold;padding: 5px 5px 5px 5px;}" & vbCrLf
        FinalHTML &= ".ELLEDORText{text-align:left;background-color:white;color:black;font-family:Arial;font-size: 12px;font-weight:bold;padding: 5px 5px 5px 5px;}" & vbCrLf
        FinalHTML &= ".ELLEDORGridH{word-wrap:none;text-align:left;border-bottom: solid 3px #323499;border-top: none;border-left: none;border-right: none;color:#021160;font-family:Arial;font-size: 12px;vertical-align:top;font-weight:bold;height:30px;padding: 5px 1px 1px 3px;}" & vbCrLf
        FinalHTML &= ".ELLEDORGridF{text-align:left;border-bottom: none;border-top: solid 1px #323499;border-left: none;border-right: none;background-color:white;color:#021160;font-family:Arial;font-size: 12px;vertical-align:top;font-weight:bold;height:30px;padding: 5px 1px 1px 3px;}" & vbCrLf
        FinalHTML &= ".ELLEDORGridD{word-wrap:none;text-align:left;color:black;font-family:Arial;font-size: 11px;border-bottom: none;border-top: none;border-left: none;border-right: none;height:20px;}" & vbCrLf
        FinalHTML &= ".STIMHeadBar{text-align:left;border-bottom: solid 3px #323499;border-top: none;border-left: none;border-right: none;background-color:white;color:#021160;font-family:Arial;font-size: 20px;vertical-align:bottom;font-weight:normal;height:30px;padding: 5px 5px 5px 5px;}" & vbCrLf
        FinalHTML &= ".ELLEDORHeadBar{text-align:left;background-color:#323499;color:white;font-family:Arial;font-size: 12px;font-weight:bold;padding: 3px 5px 3px 5px;text-transform:uppercase;}" & vbCrLf
        FinalHTML &= "</style>" & vbCrLf

        FinalHTML &= "<table cellpadding=0 cellspacing=0 border=0 width='100%'>" & vbCrLf
        FinalHTML &= "<TR><TD class=STIMHeadBar colspan=2>" & sReportTitle & "</TD></TR>" & vbCrLf
        '=====================================================================================================================
        If Not IsNothing(arLabels) Then
            FinalHTML &= "<TR><TD colspan=2>"
            FinalHTML &= "<table cellpadding=0 cellspacing=0 border=0 width='100%'>"
            ' Each label is "Name;Value" rendered as two cells. The loop stops at Length-2, so the
            ' last element is never shown, and a label without ';' throws.
            For j = 0 To arLabels.Length - 2
                Dim oDetails As String() = arLabels(j).Split(";")
                FinalHTML &= "<TR><TD class=ELLEDORLabel>" & oDetails(0) & "</TD><TD class=ELLEDORText>" & oDetails(1) & "</TD></TR>"
            Next
            FinalHTML &= "</table>"
            FinalHTML &= "</TD></TR>" & vbCrLf
            FinalHTML &= "<TR><TD class=HRLine colspan=2><img src='.' height=1 width=1></TD></TR>" & vbCrLf
        End If
        '==>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>=
        If sReportSubTitle <> "" Then
            FinalHTML &= "<TR><TD class=ELLEDORHeadBar colspan=2>" & sReportSubTitle & "</TD></TR>" & vbCrLf
        End If
        '==>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>=
        FinalHTML &= "<TR><TD class=STIMHeadBar colspan=2>"
        ' Tables render in array order until the first Nothing entry.
        For Each dt In dtArray
            If IsNothing(dt) Then Exit For
            ' Holds one running total per column and is reset for each table.
            ReDim dTotal(dt.Columns.Count)
            FinalHTML &= "<table cellpadding=0 cellspacing=0 border=0 width='100%'><TR>"

            'TR Related Changes
            If Not dt.TableName.ToUpper = "TABLE" Then
                ' Only tables named something other than the default "Table" (in any case) get a
                ' heading bar spanning their columns.
                FinalHTML &= "<TR><TD class=ELLEDORHeadBar colspan=" & dt.Columns.Count & ">" & dt.TableName & "</TD></TR>" & vbCrLf
            End If
            For i = 0 To dt.Columns.Count - 1
                If arAttributes(0, (i + iStart)) > 0 Then
                    dColumnWidth = arAttributes(0, (i + iStart))
                Else
                    dColumnWidth = 50
                End If
                ' Semicolons in a column name become line breaks in the header.
                FinalHTML &= "<TD class=ELLEDORGridH width=" & dColumnWidth & ">" & dt.Columns(i).ColumnName.Replace(";", "<BR>") & "</TD>"
            Next
            FinalHTML &= "</TR>" & vbCrLf

            For j = 0 To dt.Rows.Count - 1
                FinalHTML &= "<TR>"
                For i = 0 To dt.Columns.Count - 1
                    strTemp = chkNull(dt.Rows(j).Item(i))
                    If arAttributes(2, (i + iStart)) > 0 Then
                        ' A yes/no cell shows YES for a number above 0, and NO for an empty value
                        ' or one of 0 or less. Non-numeric text makes CInt throw.
                        If strTemp <> "" AndAlso CInt(strTemp) > 0 Then
                            FinalHTML &= "<TD class=ELLEDORGridD>YES</TD>"
                        Else
                            FinalHTML &= "<TD class=ELLEDORGridD>NO</TD>"
                        End If
                    Else
                        FinalHTML &= "<TD class=ELLEDORGridD>" & strTemp & "</TD>"
                    End If

                    ' Totals add the cleaned cell text as a Double and skip empty cells, so a
                    ' column of 2, empty, 3.5 totals 5.5.
                    If arAttributes(1, (i + iStart)) > 0 AndAlso strTemp <> "" Then
                        dTotal(i) = dTotal(i) + CDbl(strTemp)
                    End If
                Next
                FinalHTML &= "</TR>" & vbCrLf
            Next

            FinalHTML &= "<TR>"
            For i = 0 To dt.Columns.Count - 1
                If arAttributes(1, (i + iStart)) > 0 Then
                    ' The Double total is converted to text with default formatting.
                    strTemp = dTotal(i)
                Else
                    strTemp = "&nbsp;"
                End If
                FinalHTML &= "<TD class=ELLEDORGridF>" & strTemp & "</TD>"
            Next
            FinalHTML &= "</TR>" & vbCrLf
            FinalHTML &= "</table>"

            ' Advances the attribute offset by the column count plus one. A first table of 3
            ' columns uses attribute columns 0 to 2, and the next table starts at 4.
            iStart = iStart + dt.Columns.Count + 1
        Next
        FinalHTML &= "</TD></TR>" & vbCrLf
        ' The footer stamps the current year and print time at generation.
        FinalHTML &= "<TR><TD class=ELLEDORGridF colspan=2>&copy; Copyright 2003 - " _
            & Now().Year & ", Rentafen Technologies Inc. All rights reserved. &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" _
            & "Print Date " & Now.ToString("dd-MMM-yyyy hh:mm tt") & "</TD></TR>" & vbCrLf
        FinalHTML &= "</table>"

        ' The empty Catch discards any error raised while writing the response.
        Try
            objResponse.ContentType = "application/excel"
            ' The filename comes from the title: "Sales, Q1 Report" gives Sales_Q1_Report.XLS.
            objResponse.AddHeader("content-disposition", "attachment; filename=" & sReportTitle.Replace(" ", "_").Replace(",", "") & ".XLS")
            objResponse.Write(FinalHTML)
            objResponse.Flush()
            ' End stops the rest of the request after the workbook is written.
            objResponse.End()
        Catch exp As Exception

        End Try
    End Sub
End Class
