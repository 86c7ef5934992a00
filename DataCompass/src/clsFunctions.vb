Imports System.Xml.XPath
Public Class clsFunctions
    ''' <summary>
    ''' Runs strMDX against the given server and database and collects, for each member position on
    ''' the rows axis (Axes(1)), the distinct members found there in first-seen order. Each distinct
    ''' member adds its caption to strDimLabels, its unique name to strDimValues, its position index
    ''' to strDimBase, and 1 or 0 to strDimExpandable depending on whether it has children. Row
    ''' tuples (A,X), (A,Y), (B,X) give labels "A,B,X,Y" and base "0,0,1,1". The outputs are
    ''' appended to, so they are expected to arrive empty.
    ''' </summary>
    Public Sub parseMDX4Dims_Expand(ByVal strSrv As String, ByVal strDB As String, ByVal strMDX As String, ByRef strDimLabels As String, ByRef strDimValues As String, ByRef strDimBase As String, ByRef iDimCount As Integer, ByRef strDimExpandable As String)

        ' Doubled backslashes are collapsed first, so "host\\instance" becomes "host\instance".
        Dim oConn As New Microsoft.AnalysisServices.AdomdClient.AdomdConnection("Datasource=" + QuoteConnValue(strSrv.Replace("\\", "\")) + "; Provider=msolap; Initial Catalog=" + QuoteConnValue(strDB) + ";")
        Dim oDatasetCommand As Microsoft.AnalysisServices.AdomdClient.AdomdCommand

        oConn.Open()
        oDatasetCommand = oConn.CreateCommand()
        oDatasetCommand.CommandText = strMDX

        Dim oCellset = oDatasetCommand.ExecuteCellSet

        ' Array sizes come from the member count of the first row tuple; every tuple on one axis
        ' has the same count.
        Dim s(oCellset.Axes(1).Positions(0).Members.Count - 1) As String
        Dim sUniq(oCellset.Axes(1).Positions(0).Members.Count - 1) As String
        Dim sBase(oCellset.Axes(1).Positions(0).Members.Count) As String
        Dim sExpandable(oCellset.Axes(1).Positions(0).Members.Count) As String

        For iM As Integer = 0 To oCellset.Axes(1).Positions.Count - 1
            ' Overwritten for each tuple, so it ends as the member count of the last row tuple.
            iDimCount = oCellset.Axes(1).Positions(iM).Members.Count

            For iQ As Integer = 0 To oCellset.Axes(1).Positions(iM).Members.Count - 1
                ' Nothing equals "" in Visual Basic, so this branch takes the first member seen at
                ' position iQ.
                If s(iQ) = Nothing Then
                    s(iQ) += "," + oCellset.Axes(1).Positions(iM).Members(iQ).Caption
                    sUniq(iQ) += "," + oCellset.Axes(1).Positions(iM).Members(iQ).UniqueName
                    sBase(iQ) += "," & iQ
                    If oCellset.Axes(1).Positions(iM).Members(iQ).ChildCount > 0 Then
                        sExpandable(iQ) += ",1"
                    Else
                        sExpandable(iQ) += ",0"
                    End If
                ElseIf (sUniq(iQ) + ",").IndexOf("," + oCellset.Axes(1).Positions(iM).Members(iQ).UniqueName + ",") < 0 Then
                    s(iQ) += "," + oCellset.Axes(1).Positions(iM).Members(iQ).Caption
                    sUniq(iQ) += "," + oCellset.Axes(1).Positions(iM).Members(iQ).UniqueName
                    sBase(iQ) += "," & iQ
                    If oCellset.Axes(1).Positions(iM).Members(iQ).ChildCount > 0 Then
                        sExpandable(iQ) += ",1"
                    Else
                        sExpandable(iQ) += ",0"
                    End If
                End If
            Next

        Next
        oConn.Close()

        ' Concatenating position by position keeps every list aligned, so the n-th entry of each
        ' output describes the same member.
        For i = 0 To s.Length - 1
            strDimLabels += s(i)
            strDimValues += sUniq(i)
            strDimBase += sBase(i)
            strDimExpandable += sExpandable(i)
        Next
        ' Each collected entry begins with a comma, so one leading character is dropped; checking
        ' strDimBase alone is enough because every branch appends to all the lists together.
        If strDimBase.Length > 0 Then
            strDimLabels = strDimLabels.Substring(1)
            strDimValues = strDimValues.Substring(1)
            strDimBase = strDimBase.Substring(1)
            strDimExpandable = strDimExpandable.Substring(1)
        End If

    End Sub
    ''' <summary>
    ''' Splits off the first brace-delimited set: strDim gets its trimmed contents, and strMDX keeps
    ''' the text after the closing brace and one more character. For example, "{[A].[B]}, {[C]}"
    ''' gives strDim "[A].[B]" and strMDX "{[C]}". Without a brace pair the whole input becomes
    ''' strDim and strMDX becomes "".
    ''' </summary>
    Public Sub parseDim_DrillDown(ByRef strMDX As String, ByRef strDim As String)

        Dim i1 As Integer = strMDX.IndexOf("{")
        Dim i2 As Integer = If(i1 < 0, -1, strMDX.IndexOf("}", i1))
        If i2 < 0 Then
            strDim = strMDX
            strMDX = ""
        Else
            strDim = strMDX.Substring(i1 + 1, i2 - i1 - 1).Trim
            ' When the closing brace is the last character, the start index is past the string's
            ' length and Substring throws, so the remainder is set to "".
            Try
                strMDX = strMDX.Substring(i2 + 2).Trim
            Catch ex As Exception
                strMDX = ""
            End Try
        End If
        i1 = strDim.IndexOf("{")
        If i1 >= 0 Then
            i2 = strDim.IndexOf("}", i1)
            If i2 >= 0 Then
                strDim = strMDX.Substring(i1 + 1, i2 - i1 - 1).Trim
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same collection as parseMDX4Dims_Expand over the rows axis, but without the expandable flag
    ''' and with a caller-supplied connection string; strDimBase holds each member's position index.
    ''' </summary>
    Public Sub parseMDX4Dims_Eliminate(ByVal strMDX As String, ByRef strDimLabels As String, ByRef strDimValues As String, ByRef strDimBase As String, ByVal strConnectionString As String)
        Dim oConn As New Microsoft.AnalysisServices.AdomdClient.AdomdConnection(strConnectionString)
        Dim oDatasetCommand As Microsoft.AnalysisServices.AdomdClient.AdomdCommand

        oConn.Open()
        oDatasetCommand = oConn.CreateCommand()
        oDatasetCommand.CommandText = strMDX

        Dim oCellset = oDatasetCommand.ExecuteCellSet

        Dim s(oCellset.Axes(1).Positions(0).Members.Count - 1) As String
        Dim sUniq(oCellset.Axes(1).Positions(0).Members.Count - 1) As String
        Dim sLevel(oCellset.Axes(1).Positions(0).Members.Count) As String
        For iM As Integer = 0 To oCellset.Axes(1).Positions.Count - 1

            For iQ As Integer = 0 To oCellset.Axes(1).Positions(iM).Members.Count - 1
                If s(iQ) = Nothing Then
                    s(iQ) += "," + oCellset.Axes(1).Positions(iM).Members(iQ).Caption
                    sUniq(iQ) += "," + oCellset.Axes(1).Positions(iM).Members(iQ).UniqueName
                    sLevel(iQ) += "," & iQ
                ElseIf (sUniq(iQ) + ",").IndexOf("," + oCellset.Axes(1).Positions(iM).Members(iQ).UniqueName + ",") < 0 Then
                    s(iQ) += "," + oCellset.Axes(1).Positions(iM).Members(iQ).Caption
                    sUniq(iQ) += "," + oCellset.Axes(1).Positions(iM).Members(iQ).UniqueName
                    sLevel(iQ) += "," & iQ
                End If
            Next

        Next
        oConn.Close()

        For i = 0 To s.Length - 1
            strDimLabels += s(i)
            strDimValues += sUniq(i)
            strDimBase += sLevel(i)
        Next
        If strDimBase.Length > 0 Then
            strDimLabels = strDimLabels.Substring(1)
            strDimValues = strDimValues.Substring(1)
            strDimBase = strDimBase.Substring(1)
        End If
    End Sub
    ''' <summary>
    ''' Same as parseMDX4Dims_Eliminate but reads the columns axis (Axes(0)), so the lists describe
    ''' the members placed on columns.
    ''' </summary>
    Public Sub parseMDX4Dims_Sort(ByVal strMDX As String, ByRef strDimLabels As String, ByRef strDimValues As String, ByRef strDimBase As String, ByVal strConnectionString As String)
        Dim oConn As New Microsoft.AnalysisServices.AdomdClient.AdomdConnection(strConnectionString)
        Dim oDatasetCommand As Microsoft.AnalysisServices.AdomdClient.AdomdCommand

        oConn.Open()
        oDatasetCommand = oConn.CreateCommand()
        oDatasetCommand.CommandText = strMDX

        Dim oCellset = oDatasetCommand.ExecuteCellSet

        Dim s(oCellset.Axes(0).Positions(0).Members.Count - 1) As String
        Dim sUniq(oCellset.Axes(0).Positions(0).Members.Count - 1) As String
        Dim sLevel(oCellset.Axes(0).Positions(0).Members.Count) As String
        For iM As Integer = 0 To oCellset.Axes(0).Positions.Count - 1

            For iQ As Integer = 0 To oCellset.Axes(0).Positions(iM).Members.Count - 1
                If s(iQ) = Nothing Then
                    s(iQ) += "," + oCellset.Axes(0).Positions(iM).Members(iQ).Caption
                    sUniq(iQ) += "," + oCellset.Axes(0).Positions(iM).Members(iQ).UniqueName
                    sLevel(iQ) += "," & iQ
                ElseIf (sUniq(iQ) + ",").IndexOf("," + oCellset.Axes(0).Positions(iM).Members(iQ).UniqueName + ",") < 0 Then
                    s(iQ) += "," + oCellset.Axes(0).Positions(iM).Members(iQ).Caption
                    sUniq(iQ) += "," + oCellset.Axes(0).Positions(iM).Members(iQ).UniqueName
                    sLevel(iQ) += "," & iQ
                End If
            Next

        Next
        oConn.Close()

        For i = 0 To s.Length - 1
            strDimLabels += s(i)
            strDimValues += sUniq(i)
            strDimBase += sLevel(i)
        Next
        If strDimBase.Length > 0 Then
            strDimLabels = strDimLabels.Substring(1)
            strDimValues = strDimValues.Substring(1)
            strDimBase = strDimBase.Substring(1)
        End If
    End Sub
End Class
