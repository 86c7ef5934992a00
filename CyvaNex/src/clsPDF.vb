' Builds a PDF report from one or more DataTables and either streams it to the browser as an
' attachment or saves it to disk. DownloadPDF draws the labels and subtitle on the first page.
' FillGrid then splits each table into page-sized chunks through MakeTableRows, and FillImages
' adds one page per image. A final pass stamps the title, logo, footer and page number onto every
' page in PageArr. PageArr, iCurrentCnt and iAttributeCount are shared between these methods: they
' hold the page list, the next row to print, and where the current table's columns start in
' arAttributes.
Imports sharpPDF
Imports sharpPDF.Elements
Imports sharpPDF.Enumerators
Imports sharpPDF.Tables
Imports System.Web
Imports System.Data
Imports System.IO
Imports System.Security.Cryptography
Imports ExcelUtil

Public Class clsPDF

    ''' <summary>
    ''' Every page added to the document is also pushed here so the final pass can number them.
    ''' Nothing in the class clears this list or iAttributeCount, so both carry over between calls
    ''' on one instance.
    ''' </summary>
    Dim PageArr As New ArrayList
    ''' <summary>
    ''' Index of the next row of the current table to print. MakeTableRows advances it and FillGrid
    ''' resets it to 0 after each table.
    ''' </summary>
    Dim iCurrentCnt As Integer = 0
    ''' <summary>
    ''' Column offset into arAttributes for the table being drawn.
    ''' </summary>
    Dim iAttributeCount As Integer = 0
    ''' <summary>
    ''' Text of the cell being written, shared by the data-row and totals loops in MakeTableRows.
    ''' </summary>
    Dim strTemp As String

    ''' <summary>
    ''' The page border is inset 10 units from every edge; for an 842 by 595 page the corners are
    ''' (10, 832) and (585, 10).
    ''' </summary>
    Private Function GetPagebox(ByVal iPgHight As Integer, _
                          ByVal iPgWidth As Integer) As rectangleElement
        Return New rectangleElement(10, iPgHight - 10, _
                                    iPgWidth - 10, 10, _
                                    pdfColor.LightBlue, pdfColor.White)
    End Function

    ''' <summary>
    ''' DBNull gives "" and dates become MM/dd/yyyy. Other values are trimmed, lose character 160,
    ''' and have each pair of spaces replaced by one in a single pass, so four spaces become two.
    ''' Strings also get apostrophes doubled, so "O'Neil " prints as O''Neil.
    ''' </summary>
    Private Function chkNull(ByVal obj As Object) As String

        If obj Is DBNull.Value Then
            Return ""
        ElseIf obj.GetType.FullName = "System.String" Then
            Return CStr(obj).Replace("'", "''").Trim.Replace("  ", " ").Replace(Chr(160), "")
        ElseIf obj.GetType.FullName = "System.DateTime" Then
            Return Format(CDate(obj), "MM/dd/yyyy")
        Else
            Return CStr(obj).Trim.Replace("  ", " ").Replace(Chr(160), "")
        End If

    End Function

    Public Sub DownloadPDF(ByRef objResponse As HttpResponse, ByRef DBManager As clsDBManager, _
                          ByVal iPgHight As Integer, ByVal iPgWidth As Integer, _
                          ByVal ImagesPath As String, ByVal sReportTitle As String, _
                          ByVal arLabels As String(), ByVal sReportSubTitle As String, _
                          ByRef dt As DataTable, ByVal arAttributes As Integer(,), _
                          Optional ByVal iLeftLabel As Integer = 150)

        ' Single-table form without images; it passes Nothing for arImages, so no image pages are
        ' added.
        DownloadPDF(objResponse, DBManager, iPgHight, iPgWidth, ImagesPath, sReportTitle, _
        arLabels, sReportSubTitle, dt, arAttributes, Nothing, iLeftLabel)

    End Sub
    Public Sub DownloadPDF(ByRef objResponse As HttpResponse, ByRef DBManager As clsDBManager, _
                          ByVal iPgHight As Integer, ByVal iPgWidth As Integer, _
                          ByVal ImagesPath As String, ByVal sReportTitle As String, _
                          ByVal arLabels As String(), ByVal sReportSubTitle As String, _
                          ByRef dt As DataTable, ByVal arAttributes As Integer(,), _
                          ByVal arImages As String(,), _
                          Optional ByVal iLeftLabel As Integer = 150)


        ' dtArray(1) has two slots and the second stays Nothing. FillGrid stops at the first
        ' Nothing, so only dt is drawn.
        Dim dtArray(1) As DataTable
        dtArray(0) = dt

        DownloadPDF(objResponse, DBManager, iPgHight, iPgWidth, ImagesPath, sReportTitle, _
        arLabels, sReportSubTitle, dtArray, arAttributes, arImages, iLeftLabel)

    End Sub

    Public Sub DownloadPDF(ByRef objResponse As HttpResponse, ByRef DBManager As clsDBManager, _
                          ByVal iPgHight As Integer, ByVal iPgWidth As Integer, _
                          ByVal ImagesPath As String, ByVal sReportTitle As String, _
                          ByVal arLabels As String(), ByVal sReportSubTitle As String, _
                          ByRef dt() As DataTable, ByVal arAttributes As Integer(,), _
                          ByVal arImages As String(,), _
                          Optional ByVal iLeftLabel As Integer = 150, _
                          Optional ByVal bDownload As Boolean = True, _
                          Optional ByVal sSavePath As String = "", _
                          Optional ByVal bBreakCols As Boolean = False)

        Dim i As Integer
        Dim iY As Integer
        Dim myDoc As New pdfDocument("Rentafen Applications", "RENTAFEN_TECHNOLOGIES", False)
        ' The first page is created here and registered in PageArr; later pages come from FillGrid
        ' and FillImages.
        Dim myPage As pdfPage = myDoc.addPage(iPgHight, iPgWidth)
        PageArr.Add(myPage)
        myPage.addElement(GetPagebox(iPgHight, iPgWidth))
        Dim myRect As rectangleElement
        Dim myTable As pdfTable

        ' File names are appended straight to ImagesPath, so it must end with a separator. The
        ' images are looked up later by the keys logo, chk and uchk.
        myDoc.addImageReference(ImagesPath & "PrintLogo.gif", "logo")
        myDoc.addImageReference(ImagesPath & "cchk.gif", "chk")
        myDoc.addImageReference(ImagesPath & "uchk.gif", "uchk")

        ' Without labels, the content starts at iPgHight - 80, just under the header rule drawn
        ' later at iPgHight - 81.
        If IsNothing(arLabels) Then
            iY = iPgHight - 80
        Else

            ' Each label is "caption;value": the caption is drawn in dark blue at x 40 and the
            ' value in black at iLeftLabel. Rows are 20 apart, starting 100 below the top, so on
            ' an 842-high page they sit at 742, 722 and so on. The loop stops at Length - 2, so
            ' the last array entry is not drawn.
            For i = 0 To arLabels.Length - 2
                Dim arTemp() As String = arLabels(i).Split(";")
                iY = iPgHight - 100 - (i * 20)
                myPage.addText(arTemp(0), 40, iY, myDoc.getFontReference(predefinedFont.csHelveticaBold), 12, pdfColor.DarkBlue)
                myPage.addText(arTemp(1), iLeftLabel, iY, myDoc.getFontReference(predefinedFont.csHelveticaBold), 12, pdfColor.Black)
            Next

            ' A dark blue rule 10 units below the last label separates the labels from the
            ' content.
            iY = iY - 10
            myRect = New rectangleElement(20, iY, iPgWidth - 20, iY + 2, pdfColor.DarkBlue, pdfColor.DarkBlue)
            myPage.addElement(myRect)
        End If

        If sReportSubTitle <> "" Then
            ' The subtitle is written in white upper case on a 20-high dark blue bar placed 30
            ' units lower.
            iY = iY - 30
            myRect = New rectangleElement(20, iY, iPgWidth - 20, iY + 20, pdfColor.DarkBlue, pdfColor.DarkBlue)
            myPage.addElement(myRect)
            myPage.addParagraph(sReportSubTitle.ToUpper, 30, iY + 25, myDoc.getFontReference(predefinedFont.csHelveticaBold), 13, 20, iPgWidth - 140, pdfColor.White)
        End If

        ' FillImages, called next, always starts new pages, one per image, after wherever the grid
        ' ended.
        FillGrid(myPage, myDoc, iPgWidth, iPgHight, iY, dt, arAttributes, bBreakCols)

        If Not IsNothing(arImages) Then
            FillImages(myPage, myDoc, iPgWidth, iPgHight, arImages)
        End If


        ' Headers and footers are stamped only after every page exists, so "Page i of N" uses the
        ' final size of PageArr.
        For i = 0 To PageArr.Count - 1

            myPage = PageArr(i)

            myPage.addParagraph(sReportTitle, 30, iPgHight - 50, myDoc.getFontReference(predefinedFont.csHelvetica), 20, 20, iPgWidth - 140, pdfColor.DarkBlue)

            myPage.addImage(myDoc.getImageReference("logo"), iPgWidth - 175, iPgHight - 82, 71, 154)

            myRect = New rectangleElement(20, iPgHight - 81, iPgWidth - 20, iPgHight - 83, pdfColor.DarkBlue, pdfColor.DarkBlue)
            myPage.addElement(myRect)

            myPage.addText("© Copyright 2003 - " & Now.Year & _
                           ", Rentafen Technologies Inc. All rights reserved.                      Print Date " & _
                           Now.ToString("dd-MMM-yyyy hh:mm tt"), 26, 25, myDoc.getFontReference(predefinedFont.csHelvetica), 10)

            myPage.addText("Page " & (i + 1) & " of " & PageArr.Count, iPgWidth - 80, 25, myDoc.getFontReference(predefinedFont.csHelvetica), 10)

            myRect = New rectangleElement(20, 41, iPgWidth - 20, 43, pdfColor.DarkBlue, pdfColor.DarkBlue)
            myPage.addElement(myRect)

        Next

        ' Response.End raises ThreadAbortException; this Catch swallows it, but the runtime raises
        ' it again at the end of the block. Any other failure goes on to the caller.
        Try

            Dim strFileName As String = "PDFReport.pdf"

            ' When saving, sSavePath is created if missing. The file is always named PDFReport.pdf
            ' and appended straight to sSavePath, which therefore needs a trailing separator.
            If Not bDownload Then

                If Not System.IO.Directory.Exists(sSavePath) Then
                    System.IO.Directory.CreateDirectory(sSavePath)
                End If

                myDoc.createPDF(sSavePath & strFileName)

            Else

                objResponse.ContentType = "application/pdf"
                ' The download name is the title with spaces turned into underscores, so "Sales
                ' Report" is sent as Sales_Report.PDF.
                objResponse.AddHeader("content-disposition", "attachment; filename=" & sReportTitle.Replace(" ", "_") & ".PDF")
                myDoc.createPDF(objResponse.OutputStream)

                objResponse.Flush()
                objResponse.End()
            End If


        Catch ex As System.Threading.ThreadAbortException


        End Try


    End Sub

    ''' <summary>
    ''' Draws each table in dtArray in order and stops at the first Nothing entry. A table with no
    ''' rows draws nothing but still moves the attribute offset on.
    ''' </summary>
    Private Sub FillGrid(ByVal myPage As pdfPage, ByVal myDoc As pdfDocument, _
                          ByVal iPgWidth As Integer, ByRef iPgHight As Integer, _
                          ByVal iY As Integer, ByRef dtArray() As DataTable, ByVal arAttributes As Integer(,), Optional ByVal bBreakCols As Boolean = False)

        Dim iPre As Integer
        Dim myRect As rectangleElement
        Dim myTable As pdfTable
        Dim myRow As pdfTableRow
        Dim sTemp As String = ""
        Dim dTotal() As Double

        For Each dt As DataTable In dtArray

            If IsNothing(dt) Then Exit For

            ' ReDim gives Columns.Count + 1 slots. The array goes ByRef to MakeTableRows, so
            ' totals build up across all chunks of this table.
            ReDim dTotal(dt.Columns.Count)

            If dt.Rows.Count > 0 Then

                ' A table still carrying the default name TABLE gets no caption bar; any other
                ' name is shown upper-cased on a dark blue bar.
                If dt.TableName.ToUpper <> "TABLE" Then

                    iY = iY - 30
                    myRect = New rectangleElement(20, iY, iPgWidth - 20, iY + 20, pdfColor.DarkBlue, pdfColor.DarkBlue)
                    myPage.addElement(myRect)
                    myPage.addParagraph(dt.TableName.ToUpper, 30, iY + 25, myDoc.getFontReference(predefinedFont.csHelveticaBold), 13, 20, iPgWidth - 140, pdfColor.White)

                End If

                ' Each pass prints one chunk. MakeTableRows advances iCurrentCnt, so the loop ends
                ' once every row is printed. Chunks after the first start on a new page at
                ' iPgHight - 80.
                While iCurrentCnt < dt.Rows.Count


                    If iCurrentCnt > 0 Then
                        myPage = myDoc.addPage(iPgHight, iPgWidth)
                        myPage.addElement(GetPagebox(iPgHight, iPgWidth))
                        PageArr.Add(myPage)
                        iY = iPgHight - 80
                    End If

                    ' iPre starts at the chunk's top, and MakeTableRows lowers it to the bottom of
                    ' the rows it wrote.
                    iPre = iY
                    myTable = MakeTableRows(myDoc, iPre, dt, iPgHight, iPgWidth, arAttributes, dTotal, bBreakCols)

                    myTable.coordY = iY - 1
                    myTable.coordX = 20
                    myPage.addTable(myTable)
                    ' A rule is drawn 45 units below the chunk's top, near the foot of the 50-high
                    ' header row.
                    iY = iY - 45
                    myRect = New rectangleElement(20, iY, iPgWidth - 20, iY + 2, pdfColor.DarkBlue, pdfColor.DarkBlue)
                    myPage.addElement(myRect)

                End While


                'Draw a line Below the table
                myRect = New rectangleElement(20, iPre, iPgWidth - 20, iPre + 1, pdfColor.DarkBlue, pdfColor.DarkBlue)
                ' After the last chunk, a line marks the table's bottom at iPre, and the next
                ' table starts 30 units below it on the same page.
                myPage.addElement(myRect)
                iPre = iPre - 30
                iY = iPre
            End If

            iCurrentCnt = 0
            ' The offset grows by Columns.Count + 1. With a 4-column first table, the second table
            ' reads its attributes from column 5 of arAttributes onward.
            iAttributeCount = iAttributeCount + dt.Columns.Count + 1

        Next dt

    End Sub

    ''' <summary>
    ''' Builds one page-sized chunk of dt, starting at row iCurrentCnt. In arAttributes, row 0 holds
    ''' column widths, row 1 flags columns to total and row 2 flags checkbox columns, each indexed
    ''' by column plus iAttributeCount. iY drops 50 for the header and 20 per row, and the chunk
    ''' ends early once iY reaches 80 or less with rows still left. Starting at 762, the header
    ''' leaves 712 and the 32nd row brings it to 72, so 32 rows fit.
    ''' </summary>
    Private Function MakeTableRows(ByVal myDoc As pdfDocument, ByRef iY As Integer, _
                                   ByRef dt As DataTable, _
                                   ByVal iPgHight As Integer, ByVal iPgWidth As Integer, _
                                   ByVal arAttributes As Integer(,), ByRef arTotal() As Double, _
                                   Optional ByVal bBreakCols As Boolean = False) As pdfTable

        Dim iWidth As Integer
        Dim myTable As New pdfTable(myDoc)
        Dim myRow As pdfTableRow = myTable.createRow

        myTable = New pdfTable(myDoc, 0, pdfColor.White, 4, _
                                           New pdfTableStyle(myDoc.getFontReference(predefinedFont.csHelvetica), 12, pdfColor.Black, pdfColor.White), _
                                           New pdfTableStyle(myDoc.getFontReference(predefinedFont.csHelvetica), 10, pdfColor.Black, pdfColor.White), _
                                           New pdfTableStyle(myDoc.getFontReference(predefinedFont.csHelvetica), 10, pdfColor.Black, pdfColor.White))

        For c As Integer = 0 To dt.Columns.Count - 1

            ' Widths of zero or less fall back to 50.
            If arAttributes(0, c + iAttributeCount) > 0 Then
                iWidth = arAttributes(0, c + iAttributeCount)
            Else
                iWidth = 50
            End If

            myTable.tableHeader.addColumn(iWidth, predefinedAlignment.csLeft)
            ' Each ';'-separated part of the column name is added as its own text in the header
            ' cell. The cell is fixed at 50 high to match the 50 taken off iY.
            Dim arHeader() As String = dt.Columns(c).ColumnName.Split(";")
            For Each sHeader As String In arHeader
                myTable.tableHeader(c).addText(sHeader, myDoc.getFontReference(predefinedFont.csHelveticaBold), 11, pdfColor.DarkBlue)
            Next
            myTable.tableHeader(c).columnHeight = 50
        Next
        iY = iY - 50


        For i As Integer = iCurrentCnt To dt.Rows.Count - 1

            ' Counted before the row is drawn, so FillGrid's loop and the next chunk both see the
            ' rows already used.
            iCurrentCnt = iCurrentCnt + 1

            myRow = myTable.createRow

            For c As Integer = 0 To dt.Columns.Count - 1

                myRow(c).columnHeight = 20
                strTemp = chkNull(dt.Rows(i)(c))

                If arAttributes(2, c + iAttributeCount) > 0 Then
                    ' Checkbox cells hold a number; a null becomes "" and draws an empty box.
                    ' Values above zero draw a ticked box.
                    If strTemp <> "" AndAlso CInt(strTemp) > 0 Then
                        myRow(c).addImage(myDoc.getImageReference("chk"), 13, 13)
                    Else
                        myRow(c).addImage(myDoc.getImageReference("uchk"), 13, 13)
                    End If
                Else
                    myRow(c).addText(strTemp, myDoc.getFontReference(predefinedFont.csHelvetica), 10, pdfColor.Black)
                End If


                ' arTotal is the caller's array, so sums build up across page chunks and are
                ' printed once, in the totals row. A null adds nothing.
                If arAttributes(1, c + iAttributeCount) > 0 AndAlso strTemp <> "" Then arTotal(c) += CDbl(strTemp)

            Next
            myTable.addRow(myRow)
            iY = iY - 20
            ' Because of the i < Count - 1 test, the last row never ends a chunk early. The totals
            ' row below is therefore added only to the chunk holding the final row.
            If iY <= 80 And i < dt.Rows.Count - 1 Then
                Return myTable
            End If

        Next i

        ' In the totals row, columns flagged in attribute row 1 show the sum kept in arTotal and
        ' the others stay blank. The Double becomes text by implicit conversion.
        myRow = myTable.createRow

        For c As Integer = 0 To dt.Columns.Count - 1

            myRow(c).columnHeight = 20

            If arAttributes(1, c + iAttributeCount) > 0 Then
                strTemp = arTotal(c)
            Else
                strTemp = ""
            End If

            myRow(c).addText(strTemp, myDoc.getFontReference(predefinedFont.csHelveticaBold), 12, pdfColor.DarkBlue)
        Next
        myTable.addRow(myRow)

        Return myTable

    End Function

    ''' <summary>
    ''' arImages has two rows, captions in row 0 and file paths in row 1, so Length / 2 is the
    ''' number of images. Each image gets a new page, added to PageArr, with its caption near the
    ''' top. The image is registered under the key IMG plus its index.
    ''' </summary>
    Private Sub FillImages(ByVal myPage As pdfPage, ByVal myDoc As pdfDocument, _
                           ByVal iPgWidth As Integer, ByRef iPgHight As Integer, _
                           ByVal arImages As String(,))


        For i As Integer = 0 To arImages.Length / 2 - 1

            myPage = myDoc.addPage(iPgHight, iPgWidth)
            myPage.addElement(GetPagebox(iPgHight, iPgWidth))
            PageArr.Add(myPage)

            myDoc.addImageReference(arImages(1, i), "IMG" & i)
            myPage.addParagraph(arImages(0, i), 30, iPgHight - 90, myDoc.getFontReference(predefinedFont.csHelvetica), 16, 20, iPgWidth - 140, pdfColor.DarkBlue)

            myPage.addImage(myDoc.getImageReference("IMG" & i), 15, 100)
        Next

    End Sub

End Class
