Imports System.Data
Imports System.Windows.Forms
''' <summary>
''' Shared helpers: one builds a SQL Server connection string, and the others export and import
''' Excel files through the Jet OLE DB provider, which treats a worksheet as a table.
''' </summary>
Public Class clsDB

    Public Sub New()

    End Sub

    ' ==================================================================
    ' MS SQLServer
    ' ------------------------------------------------------------------
    Public Shared Function SQLConnectionString(ByVal strServer As String, ByVal strDB As String, ByVal strUser As String, ByVal strPassword As String, ByVal bIntegratedSecurity As Boolean) As String
        ' Values are inserted verbatim, User ID and Password are always included, and the flag is
        ' written as "True" or "False".
        Return ("Server=" + strServer + ";" _
            & "Database=" + strDB + ";" _
            & "User ID=" + strUser + ";" _
            & "Password=" + strPassword + ";" _
            & "Trusted_Connection=" + CStr(bIntegratedSecurity) + ";")
    End Function

#Region "ExcelImportExport"

    ' ==================================================================
    ' MS Excel
    ' ------------------------------------------------------------------
    ' dependency:   c:\windows\system32\odbcjt32.dll
    '               c:\windows\system32\odbcji32.dll
    '               Must impor: System.Data.OleDb
    ' useage:       DB.ExcelExport _
    '                   ("C:\temp", _
    '                   dt, _
    '                   "Sheet1", _
    '                   True, False, True)
    '               Dim dt as Datatable
    '               dt = DB.ExcelImport("C:\temp.xls","[Sheet1]")
    ' ------------------------------------------------------------------
    Public Shared Sub ExcelExport( _
                                    ByVal strXLfile As String, _
                                    ByVal dtTable As DataTable, _
                                    Optional ByVal strSheetname As String = "", _
                                    Optional ByVal bAddRowID As Boolean = True, _
                                    Optional ByVal bLaunchAfter As Boolean = True, _
                                    Optional ByVal bAskBeforeOverwrite As Boolean = True _
                                )

        ' does file exist, can we overwrite?
        If System.IO.File.Exists(strXLfile) Then
            ' With asking turned off, an existing file is deleted silently; answering No keeps the
            ' file and exports nothing.
            If Not bAskBeforeOverwrite Then
                System.IO.File.Delete(strXLfile)
            ElseIf MessageBox.Show("File Exists.  Overwrite?", "Overwrite?", MessageBoxButtons.YesNo) = DialogResult.No Then
                Exit Sub
            Else
                System.IO.File.Delete(strXLfile)
            End If
        End If

        ' build the column lists
        Dim strCreateColumns As String = ""
        Dim strInsertColumns As String = ""
        Dim strText As String
        For iCol As Integer = 0 To dtTable.Columns.Count - 1
            ' Only Int16 columns become numeric float columns; every other type, wider integers
            ' and dates included, is created as text.
            Select Case dtTable.Columns(iCol).DataType.Name.ToLower
                Case "int16"
                    strText = "float"
                Case Else
                    strText = "text"
            End Select
            ' Each entry starts with a comma so that the list can be prefixed or trimmed below.
            ' For example, Name (String) and Age (Int16) with a row ID give "RowID float,[Name]
            ' text,[Age] float".
            strCreateColumns &= ",[" & dtTable.Columns(iCol).ColumnName & "] " & strText
            strInsertColumns &= ",[" & dtTable.Columns(iCol).ColumnName & "]"
        Next

        ' optionally add a rowID - if there is no rowID,
        ' excel assumes that the first row is the titles
        ' of the columns.
        If bAddRowID Then
            strCreateColumns = "RowID float" & strCreateColumns
            strInsertColumns = "RowID" & strInsertColumns
        Else
            strCreateColumns = strCreateColumns.TrimStart(",")
            strInsertColumns = strInsertColumns.TrimStart(",")
        End If

        ' connection string to excel
        Dim strCon As String _
            = "Provider=Microsoft.Jet.OLEDB.4.0"
        strCon &= ";Data Source=""" & strXLfile & """"
        ' HDR=YES makes the provider treat the first row of a sheet as column names, so the
        ' created columns become the header row.
        strCon &= ";Extended Properties=""Excel 8.0;HDR=YES"""

        ' sheet name.  If none supplied, use tablename
        If strSheetname = "" Then
            ' With no name given, the table name is bracketed so that names with spaces work; a
            ' supplied name is used exactly as passed.
            strSheetname = _
                "[" & dtTable.TableName & "]"
        End If

        ' open the connection
        Dim oCon As OleDb.OleDbConnection
        oCon = New OleDb.OleDbConnection(strCon)
        oCon.Open()

        ' create a worksheet
        Dim oCmd As OleDb.OleDbCommand
        oCmd = New OleDb.OleDbCommand
        oCmd.Connection = oCon
        ' Through the Jet provider, CREATE TABLE adds a worksheet whose header row lists the
        ' columns.
        oCmd.CommandText _
            = "CREATE TABLE " _
            & strSheetname & " (" _
            & strCreateColumns & ")"
        oCmd.ExecuteNonQuery()

        ' create worksheet rows
        Dim icount As Integer = 0
        For Each dr As DataRow In dtTable.Rows
            Dim strValues As String = ""
            For iCol As Integer = 0 To dtTable.Columns.Count - 1
                Dim t As String = ""
                ' Every value, numbers included, is sent as a quoted string. ToString turns DBNull
                ' into an empty string, and doubling single quotes keeps values that contain them
                ' inside the literal.
                t = dr(iCol).ToString
                t = t.Replace("'", "''")
                strValues = strValues + "," + "'" & t & "'"
            Next
            If bAddRowID Then
                icount += 1
                ' Row IDs count from 1 in row order and are sent quoted, like the other values.
                strValues = "'" + CStr(icount) + "'" + strValues
            Else
                strValues = strValues.TrimStart(",")
            End If
            oCmd.CommandText _
                = "INSERT INTO " _
                & strSheetname & " (" _
                & strInsertColumns & ") values (" _
                & strValues & ")"
            ' One INSERT is run for each DataRow, reusing the same command object.
            oCmd.ExecuteNonQuery()
        Next

        ' close and return
        oCon.Close()

        ' launch the excel sheet
        If bLaunchAfter Then
            If System.IO.File.Exists(strXLfile) Then
                ' Process.Start on a file path opens the file with the program associated with its
                ' extension.
                System.Diagnostics.Process.Start(strXLfile)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns Nothing, not an empty table, when the file is missing; the default name ends in "$",
    ''' the form in which the provider lists worksheets.
    ''' </summary>
    Public Shared Function ExcelImport( _
                                            ByVal strXLfile As String, _
                                            Optional ByVal strSheetname As String = "Sheet1$" _
                                       ) As DataTable
        ' does file exist?
        If Not System.IO.File.Exists(strXLfile) Then
            Return Nothing
        End If

        ' connection string to excel
        Dim strCon As String _
            = "Provider=Microsoft.Jet.OLEDB.4.0"
        strCon &= ";Data Source=""" & strXLfile & """"
        strCon &= ";Extended Properties=""Excel 8.0;HDR=YES"""

        ' connect
        Dim oCon As OleDb.OleDbConnection
        oCon = New OleDb.OleDbConnection(strCon)
        oCon.Open()

        ' select all rows of the sheet
        Dim strSQL As String _
            = "SELECT * " _
            & "FROM [" & strSheetname & "]"
        Dim daResults As _
            New OleDb.OleDbDataAdapter _
                (strSQL, oCon)
        Dim dtResult As New DataTable

        ' load the table
        Try
            ' Fill builds the DataTable's columns from the header row. The Finally closes the
            ' connection even when Fill throws, and the exception still reaches the caller.
            daResults.Fill(dtResult)
        Finally
            ' close up shop
            oCon.Close()
        End Try

        ' return the tbale
        Return dtResult

    End Function
#End Region

End Class
