' Runs MDX queries against an OLAP source through ADOMD and turns the members on one axis of the
' result into flat comma-separated strings for the grid's drill down, drill up, sort, eliminate,
' expand and top-down actions. Each parseMDX4Dims method opens its own connection and cellset,
' walks every position of the axis and every member in it, and collects each distinct member once
' per member column. It closes both objects before joining the columns into its ByRef outputs. The
' outputs run in parallel: labels hold captions, values hold unique names, base holds the column
' index each entry came from, and the expandable list, where there is one, holds 1 or 0.
' parseDim_DrillDown is plain string work that splits a leading brace-delimited set off an MDX
' fragment.
Option Strict Off
Option Explicit On 
Imports System
Imports ADODB
Imports ADOMD
Public Class clsGridActions
    ''' <summary>
    ''' Moves the first {...} group of strMDX into strDim and leaves the rest in strMDX. Both are
    ''' ByRef, so the caller's strings change. For "{[A]},{[B]}" the braces sit at 0 and 4, strDim
    ''' becomes "[A]" and strMDX becomes "{[B]}", because iEnd + 2 skips the closing brace and the
    ''' one separator after it.
    ''' </summary>
    Public Sub parseDim_DrillDown(ByRef strMDX As String, ByRef strDim As String)
        Dim iStart As Integer = strMDX.IndexOf("{")
        ' The closing brace is searched for only after the opening one, so a '}' that comes before
        ' the first '{' is ignored.
        Dim iEnd As Integer = If(iStart < 0, -1, strMDX.IndexOf("}", iStart))
        ' With no opening or closing brace, the whole input becomes the dimension and nothing is
        ' left to parse.
        If iEnd < 0 Then
            strDim = strMDX
            strMDX = ""
        Else
            strDim = strMDX.Substring(iStart + 1, iEnd - iStart - 1).Trim
            ' If the closing brace is the last character, iEnd + 2 lies past the end and Substring
            ' throws, and the catch turns that into an empty remainder. With exactly one character
            ' after the brace, Substring returns an empty string without throwing.
            Try
                strMDX = strMDX.Substring(iEnd + 2).Trim
            Catch ex As Exception
                strMDX = ""
            End Try
        End If

        iStart = strDim.IndexOf("{")
        If iStart >= 0 Then
            iEnd = strDim.IndexOf("}", iStart)
            If iEnd >= 0 Then
                strDim = strMDX.Substring(iStart + 1, iEnd - iStart - 1).Trim
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the row-axis members that have children, which are the ones a drill down can open.
    ''' intCount ends as the member count of the last row position. It keeps its value on entry when
    ''' the axis has no positions.
    ''' </summary>
    Public Sub parseMDX4Dims_DrillDown(ByVal strMDX As String, ByRef strDimLabels As String, ByRef strDimValues As String, ByRef strDimBase As String, ByRef intCount As Integer, ByVal strConnectionString As String)

        Dim connSS As New Connection()
        Dim csOrg As New Cellset
        connSS.Open(strConnectionString)
        csOrg.Open(strMDX, connSS)
        Dim MemberLabels() As String
        Dim MemberValues() As String
        Dim MemberBase() As String

        ' If the row axis has no position 0, the property access throws and each array falls back
        ' to a single slot. The loops then add nothing, and the outputs come back as they were
        ' passed in.
        Try
            ReDim MemberLabels(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1)
        Catch
            ReDim MemberLabels(0)
        End Try
        Try
            ReDim MemberValues(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1)
        Catch
            ReDim MemberValues(0)
        End Try
        Try
            ReDim MemberBase(csOrg.Axes.Item(1).Positions.Item(0).Members.Count)
        Catch
            ReDim MemberBase(0)
        End Try
        Dim iRowIndex, iColIndex As Integer

        For iRowIndex = 0 To csOrg.Axes.Item(1).Positions.Count - 1
            intCount = csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Count
            For iColIndex = 0 To csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Count - 1
                ' Leaf members, with ChildCount 0, are left out of all three lists.
                If csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).ChildCount > 0 Then
                    ' Nothing marks a column that has not been seen yet. In Visual Basic an empty
                    ' string also compares equal to Nothing. The first member of a column is added
                    ' without a duplicate check.
                    If MemberLabels(iColIndex) = Nothing Then
                        MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                        MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                        MemberBase(iColIndex) &= "," & CStr(iColIndex)
                    Else
                        ' This duplicate check searches the accumulated value list, closed by a
                        ' comma, for ",UniqueName,", so each member appears once per column even
                        ' when it repeats across many rows.
                        If (MemberValues(iColIndex) & ",").IndexOf("," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName & ",") < 0 Then
                            MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                            MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                            MemberBase(iColIndex) &= "," & CStr(iColIndex)
                        End If
                    End If
                End If
            Next
        Next
        csOrg.Close()
        connSS.Close()

        ' The lists are joined column by column, so they are grouped by column, not by row. With
        ' row positions (USA, 2020), (USA, 2021), (Canada, 2020), column 0 holds ",[USA],[Canada]"
        ' and column 1 holds ",[2020],[2021]". After the leading comma is cut, values become
        ' "[USA],[Canada],[2020],[2021]" and base becomes "0,0,1,1".
        For iRowIndex = 0 To MemberLabels.Length - 1
            ' Results are appended to the ByRef strings, so a caller must pass them in empty to
            ' get only this query's members.
            strDimLabels &= MemberLabels(iRowIndex)
            strDimValues &= MemberValues(iRowIndex)
            strDimBase &= MemberBase(iRowIndex)
        Next
        ' Every kept entry starts with a comma, so Substring(1) drops only the first one. With
        ' empty inputs, the base list is non-empty exactly when some member was kept, which is why
        ' it decides the trim.
        If strDimBase.Length > 0 Then
            strDimLabels = strDimLabels.Substring(1)
            strDimValues = strDimValues.Substring(1)
            strDimBase = strDimBase.Substring(1)
        End If
    End Sub
    ''' <summary>
    ''' Collects members the same way as the row methods, but from axis 0, the column axis, and with
    ''' no filter on the members. The array sizes come from the first position of that axis, so the
    ''' query must return at least one column position or the access throws.
    ''' </summary>
    Public Sub parseMDX4Dims_Sort(ByVal strMDX As String, ByRef strDimLabels As String, ByRef strDimValues As String, ByRef strDimBase As String, ByVal strConnectionString As String)
        Dim connSS As New Connection()
        Dim csOrg As New Cellset
        connSS.Open(strConnectionString, "sa", "YOUR_PASSWORD")
        csOrg.Open(strMDX, connSS)
        Dim MemberLabels(csOrg.Axes.Item(0).Positions.Item(0).Members.Count - 1) As String
        Dim MemberValues(csOrg.Axes.Item(0).Positions.Item(0).Members.Count - 1) As String
        Dim MemberBase(csOrg.Axes.Item(0).Positions.Item(0).Members.Count) As String
        Dim iRowIndex, iColIndex As Integer

        For iRowIndex = 0 To csOrg.Axes.Item(0).Positions.Count - 1
            For iColIndex = 0 To csOrg.Axes.Item(0).Positions.Item(iRowIndex).Members.Count - 1

                ' Each member column of the column axis keeps its own distinct list. Duplicates
                ' are found as on the rows, by searching for ",UniqueName," in the list closed
                ' with a comma.
                If MemberLabels(iColIndex) = Nothing Then
                    MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(0).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                    MemberValues(iColIndex) &= "," & csOrg.Axes.Item(0).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                    MemberBase(iColIndex) &= "," & CStr(iColIndex)
                Else
                    If (MemberValues(iColIndex) & ",").IndexOf("," & csOrg.Axes.Item(0).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName & ",") < 0 Then
                        MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(0).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                        MemberValues(iColIndex) &= "," & csOrg.Axes.Item(0).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                        MemberBase(iColIndex) &= "," & CStr(iColIndex)
                    End If
                End If
            Next
        Next
        csOrg.Close()
        connSS.Close()

        For iRowIndex = 0 To MemberLabels.Length - 1
            strDimLabels &= MemberLabels(iRowIndex)
            strDimValues &= MemberValues(iRowIndex)
            strDimBase &= MemberBase(iRowIndex)
        Next
        If strDimBase.Length > 0 Then
            strDimLabels = strDimLabels.Substring(1)
            strDimValues = strDimValues.Substring(1)
            strDimBase = strDimBase.Substring(1)
        End If
    End Sub
    ''' <summary>
    ''' Collects every distinct member of the row axis, with no child or level filter, so the caller
    ''' gets the full set of row members for each column. The row axis must have at least one
    ''' position, because the array sizes come from position 0.
    ''' </summary>
    Public Sub parseMDX4Dims_Eliminate(ByVal strMDX As String, ByRef strDimLabels As String, ByRef strDimValues As String, ByRef strDimBase As String, ByVal strConnectionString As String)
        Dim connSS As New Connection()
        Dim csOrg As New Cellset
        connSS.Open(strConnectionString, "sa", "YOUR_PASSWORD")
        csOrg.Open(strMDX, connSS)

        Dim MemberLabels(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1) As String
        Dim MemberValues(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1) As String
        Dim MemberBase(csOrg.Axes.Item(1).Positions.Item(0).Members.Count) As String

        Dim iRowIndex, iColIndex As Integer

        For iRowIndex = 0 To csOrg.Axes.Item(1).Positions.Count - 1
            For iColIndex = 0 To csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Count - 1
                If MemberLabels(iColIndex) = Nothing Then
                    MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                    MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                    MemberBase(iColIndex) &= "," & CStr(iColIndex)
                Else
                    If (MemberValues(iColIndex) & ",").IndexOf("," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName & ",") < 0 Then
                        MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                        MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                        MemberBase(iColIndex) &= "," & CStr(iColIndex)
                    End If
                End If
            Next
        Next

        csOrg.Close()
        connSS.Close()

        For iRowIndex = 0 To MemberLabels.Length - 1
            strDimLabels &= MemberLabels(iRowIndex)
            strDimValues &= MemberValues(iRowIndex)
            strDimBase &= MemberBase(iRowIndex)
        Next
        If strDimBase.Length > 0 Then
            strDimLabels = strDimLabels.Substring(1)
            strDimValues = strDimValues.Substring(1)
            strDimBase = strDimBase.Substring(1)
        End If

    End Sub

    ''' <summary>
    ''' Keeps only row members whose LevelDepth is above 0, meaning they sit below the top level of
    ''' their hierarchy and have a level above them to move up to.
    ''' </summary>
    Public Sub parseMDX4Dims_DrillUp(ByVal strMDX As String, ByRef strDimLabels As String, ByRef strDimValues As String, ByRef strDimBase As String, ByRef iDimCount As Integer, ByVal strConnectionString As String)
        Dim connSS As New Connection()
        Dim csOrg As New Cellset
        connSS.Open(strConnectionString, "sa", "YOUR_PASSWORD")

        csOrg.Open(strMDX, connSS)

        Dim MemberLabels(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1) As String
        Dim MemberValues(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1) As String
        Dim MemberBase(csOrg.Axes.Item(1).Positions.Item(0).Members.Count) As String

        Dim iRowIndex, iColIndex As Integer

        For iRowIndex = 0 To csOrg.Axes.Item(1).Positions.Count - 1
            ' Reassigned on every row, so it ends as the member count of the last position. Tuples
            ' on one axis of a cellset all have the same number of members.
            iDimCount = csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Count
            For iColIndex = 0 To csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Count - 1

                If csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).LevelDepth > 0 Then

                    If MemberLabels(iColIndex) = Nothing Then
                        MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                        MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                        MemberBase(iColIndex) &= "," & CStr(iColIndex)
                    Else
                        If (MemberValues(iColIndex) & ",").IndexOf("," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName & ",") < 0 Then
                            MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                            MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                            MemberBase(iColIndex) &= "," & CStr(iColIndex)
                        End If
                    End If
                End If
            Next
        Next

        csOrg.Close()
        connSS.Close()

        For iRowIndex = 0 To MemberLabels.Length - 1
            strDimLabels &= MemberLabels(iRowIndex)
            strDimValues &= MemberValues(iRowIndex)
            strDimBase &= MemberBase(iRowIndex)
        Next

        If strDimBase.Length > 0 Then
            strDimLabels = strDimLabels.Substring(1)
            strDimValues = strDimValues.Substring(1)
            strDimBase = strDimBase.Substring(1)
        End If

    End Sub
    ''' <summary>
    ''' Collects every distinct row member, as Eliminate does, and adds a parallel flag list: 1 when
    ''' the member has children and 0 when it has none. A flag is appended only when its member is
    ''' appended, so position n of strDimExpandable describes position n of strDimValues.
    ''' </summary>
    Public Sub parseMDX4Dims_Expand(ByVal strMDX As String, ByRef strDimLabels As String, ByRef strDimValues As String, ByRef strDimBase As String, ByRef iDimCount As Integer, ByRef strDimExpandable As String, ByVal strConnectionString As String)
        Dim connSS As New Connection()
        Dim csOrg As New Cellset
        connSS.Open(strConnectionString, "sa", "YOUR_PASSWORD")
        csOrg.Open(strMDX, connSS)

        Dim MemberLabels(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1) As String
        Dim MemberValues(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1) As String
        Dim MemberBase(csOrg.Axes.Item(1).Positions.Item(0).Members.Count) As String
        Dim MemberExpandable(csOrg.Axes.Item(1).Positions.Item(0).Members.Count) As String

        Dim iRowIndex, iColIndex As Integer

        For iRowIndex = 0 To csOrg.Axes.Item(1).Positions.Count - 1
            iDimCount = csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Count
            For iColIndex = 0 To csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Count - 1
                If MemberLabels(iColIndex) = Nothing Then
                    MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                    MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                    MemberBase(iColIndex) &= "," & CStr(iColIndex)
                    ' For a row (USA, 2020) where USA has children and 2020 is a leaf, values
                    ' "[USA],[2020]" pair with expandable "1,0".
                    If csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).ChildCount > 0 Then
                        MemberExpandable(iColIndex) &= ",1"
                    Else
                        MemberExpandable(iColIndex) &= ",0"
                    End If
                Else
                    If (MemberValues(iColIndex) & ",").IndexOf("," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName & ",") < 0 Then
                        MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                        MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                        MemberBase(iColIndex) &= "," & CStr(iColIndex)
                        If csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).ChildCount > 0 Then
                            MemberExpandable(iColIndex) &= ",1"
                        Else
                            MemberExpandable(iColIndex) &= ",0"
                        End If
                    End If
                End If

            Next
        Next

        csOrg.Close()
        connSS.Close()

        For iRowIndex = 0 To MemberLabels.Length - 1
            strDimLabels &= MemberLabels(iRowIndex)
            strDimValues &= MemberValues(iRowIndex)
            strDimBase &= MemberBase(iRowIndex)
            ' The flags are joined in the same column order as the other lists, which keeps all
            ' four outputs aligned.
            strDimExpandable &= MemberExpandable(iRowIndex)
        Next
        If strDimBase.Length > 0 Then
            strDimLabels = strDimLabels.Substring(1)
            strDimValues = strDimValues.Substring(1)
            strDimBase = strDimBase.Substring(1)
            ' Trimmed under the same check as the base list. A flag is appended with every kept
            ' member, so this list also starts with a comma.
            strDimExpandable = strDimExpandable.Substring(1)
        End If

    End Sub
    ''' <summary>
    ''' Builds the same four aligned lists as parseMDX4Dims_Expand, step for step, from the row axis
    ''' of the query it is given.
    ''' </summary>
    Public Sub parseMDX4Dims_TopDown(ByVal strMDX As String, ByRef strDimLabels As String, ByRef strDimValues As String, ByRef strDimBase As String, ByRef iDimCount As Integer, ByRef strDimExpandable As String, ByVal strConnectionString As String)
        Dim connSS As New Connection()
        Dim csOrg As New Cellset
        connSS.Open(strConnectionString, "sa", "YOUR_PASSWORD")
        csOrg.Open(strMDX, connSS)

        Dim MemberLabels(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1) As String
        Dim MemberValues(csOrg.Axes.Item(1).Positions.Item(0).Members.Count - 1) As String
        Dim MemberBase(csOrg.Axes.Item(1).Positions.Item(0).Members.Count) As String
        Dim MemberExpandable(csOrg.Axes.Item(1).Positions.Item(0).Members.Count) As String

        Dim iRowIndex, iColIndex As Integer

        ' Positions are walked in axis order, so within each column the members stay in the order
        ' they first appear.
        For iRowIndex = 0 To csOrg.Axes.Item(1).Positions.Count - 1
            iDimCount = csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Count
            For iColIndex = 0 To csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Count - 1
                If MemberLabels(iColIndex) = Nothing Then
                    MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                    MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                    MemberBase(iColIndex) &= "," & CStr(iColIndex)
                    If csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).ChildCount > 0 Then
                        MemberExpandable(iColIndex) &= ",1"
                    Else
                        MemberExpandable(iColIndex) &= ",0"
                    End If
                Else
                    If (MemberValues(iColIndex) & ",").IndexOf("," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName & ",") < 0 Then
                        MemberLabels(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).Caption
                        MemberValues(iColIndex) &= "," & csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).UniqueName
                        MemberBase(iColIndex) &= "," & CStr(iColIndex)
                        If csOrg.Axes.Item(1).Positions.Item(iRowIndex).Members.Item(iColIndex).ChildCount > 0 Then
                            MemberExpandable(iColIndex) &= ",1"
                        Else
                            MemberExpandable(iColIndex) &= ",0"
                        End If
                    End If
                End If

            Next
        Next

        ' Both objects can be closed before the strings are joined, because the remaining work
        ' reads only the local arrays.
        csOrg.Close()
        connSS.Close()

        For iRowIndex = 0 To MemberLabels.Length - 1
            strDimLabels &= MemberLabels(iRowIndex)
            strDimValues &= MemberValues(iRowIndex)
            strDimBase &= MemberBase(iRowIndex)
            strDimExpandable &= MemberExpandable(iRowIndex)
        Next
        If strDimBase.Length > 0 Then
            strDimLabels = strDimLabels.Substring(1)
            strDimValues = strDimValues.Substring(1)
            strDimBase = strDimBase.Substring(1)
            strDimExpandable = strDimExpandable.Substring(1)
        End If
    End Sub
End Class
