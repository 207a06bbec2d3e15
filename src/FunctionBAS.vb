Imports System.Security.Cryptography
Imports System.Text
Imports ADODB

''' <summary>
''' Sends all database traffic through a remote service object. SQL text is Triple-DES encrypted and
''' Base64 encoded, then passed to Silo, and the encrypted reply is decrypted and rebuilt into an
''' ADODB Recordset from XML. ConnectServer must succeed before anything else, because
''' RecordsetCreator and ExecuteCommand both use the Silo object it creates. PopulateGrid, the combo
''' fillers and the Retrieve functions all query through RecordsetCreator, and
''' RetrieveValueWithInput also inserts through ExecuteCommand. CreateGrid builds DataGridView
''' columns from "name:caption:width:visible" strings, such as those from GridDefinitions, and
''' PopulateGrid then fills those columns. Most errors are caught and printed or passed to
''' fNode.Feedback, so callers get empty or default results instead of exceptions.
''' </summary>
Module FunctionBAS
    ''' <summary>
    ''' Shared by RecordsetCreator and ExecuteCommand. It stays Nothing until ConnectServer
    ''' succeeds, so any call made before then fails inside those functions' Try blocks.
    ''' </summary>
    Private Silo As SiloService.SiloFunctions 'Objects
    Public LastPage As String = ""
    Public RequestedPage As String = "Login" 'Class level variables
    Public IDPerson As Double = 2
    Public conSQL As New ADODB.Connection
    Public ConnectionString As String = My.Settings.ConnectionString
    ''' <summary>
    ''' Returns True only when the service object was constructed. If the constructor throws, the
    ''' message is printed and Silo keeps its previous value.
    ''' </summary>
    Function ConnectServer() As Boolean 'Do not change this
        Dim bDone As Boolean = False
        Try
            Silo = New SiloService.SiloFunctions
            bDone = True
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
        Return bDone
    End Function
    ''' <summary>
    ''' On any exception, such as Silo being Nothing, a bad reply or a decryption failure, the
    ''' message is printed with the unencrypted SQL. The Recordset created at the start is then
    ''' returned rather than Nothing.
    ''' </summary>
    Function RecordsetCreator(SQL As String) As Recordset
        Dim rsA As New Recordset
        Dim sFinal As String = ""
        Dim Original As String = SQL
        Try
            SQL = EncryptTripleDES(SQL, My.Settings.EncryptionKey) 'Every message to the server must be encrypted.
            Silo.Timeout = 600000 'Ten minutes, there is a large query out there.
            sFinal = Silo.FetchRecords(SQL) 'Send this string to the server... It is a reference to a silo service
            ' An empty reply returns the unopened Recordset without attempting decryption or XML
            ' parsing.
            If sFinal = "" Then
                Return rsA 'If you get a blank string back, then exit.
            End If
            sFinal = DecryptTripleDES(sFinal, My.Settings.EncryptionKey)
            ' RecordsetFromXMLString returns Nothing when parsing fails, so rsA can be Nothing
            ' from this point on.
            rsA = RecordsetFromXMLString(sFinal)
        Catch ex As Exception
            sFinal = sFinal
            Debug.Print("Error A-000: " & ex.Message, Original)
        End Try
        Return rsA
    End Function
    ''' <summary>
    ''' Writes the XML into an in-memory ADODB Stream, rewinds it and opens a Recordset from it. If
    ''' any step throws, the function's return value is never assigned, so the result is Nothing.
    ''' </summary>
    Function RecordsetFromXMLString(sXML As String) As Recordset 'Used for receiving data from the server.
        Try
            Dim strmReq As New Stream
            strmReq.Open()
            strmReq.WriteText(sXML, StreamWriteEnum.adWriteChar)
            ' After WriteText the position sits at the end of the text, so without rewinding, Open
            ' would find nothing to read.
            strmReq.Position = 0
            Dim rsA As New Recordset
            rsA.Open(strmReq)
            strmReq.Close()
            strmReq = Nothing
            RecordsetFromXMLString = rsA
            ' The return value already holds the reference, so clearing the local variable does
            ' not affect what the caller receives.
            rsA = Nothing
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The key is the MD5 hash of the key text's ASCII bytes, which is 16 bytes and so a two-part
    ''' Triple DES key. ECB mode needs no IV, so only the key text and the mode have to match on
    ''' both ends. The provider's default PKCS7 padding rounds output up to a multiple of 8 bytes: a
    ''' 10-byte UTF-8 string becomes 16 encrypted bytes, or 24 Base64 characters.
    ''' </summary>
    Function EncryptTripleDES(ByVal sIn As String, ByVal sKey As String) As String 'Goes to the server encrypted
        Dim ObjDESProvider As New TripleDESCryptoServiceProvider
        Dim ObjHashMD5 As New MD5CryptoServiceProvider()

        ' ASCII encoding turns every non-ASCII character in the key text into "?", so two keys
        ' that differ only in such characters hash to the same key.
        ObjDESProvider.Key = ObjHashMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
        ObjDESProvider.Mode = CipherMode.ECB

        Dim ObjEncryptor As ICryptoTransform = ObjDESProvider.CreateEncryptor()
        Dim buff() As Byte = UTF8Encoding.UTF8.GetBytes(sIn)
        EncryptTripleDES = Convert.ToBase64String(ObjEncryptor.TransformFinalBlock(buff, 0, buff.Length))
    End Function
    ''' <summary>
    ''' Reverses EncryptTripleDES with the same MD5-derived key and ECB mode. Input that is not
    ''' Base64, or was encrypted with a different key, throws here, and the calling function's Try
    ''' block catches it.
    ''' </summary>
    Function DecryptTripleDES(ByVal sOut As String, ByVal sKey As String) As String 'Changes back on the client
        Dim ObjDESProvider As New TripleDESCryptoServiceProvider
        Dim ObjHashMD5 As New MD5CryptoServiceProvider()
        ObjDESProvider.Key = ObjHashMD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(sKey))
        ObjDESProvider.Mode = CipherMode.ECB

        Dim ObjDecryptor As ICryptoTransform = ObjDESProvider.CreateDecryptor()
        Dim buffer() As Byte = Convert.FromBase64String(sOut)
        DecryptTripleDES = UTF8Encoding.UTF8.GetString(ObjDecryptor.TransformFinalBlock(buffer, 0, buffer.Length))
    End Function
    ''' <summary>
    ''' Returns "OK" unchanged, and any reply containing "DUPLICATE" in any letter case is also
    ''' returned unchanged. Every other reply gets the "Error 5532433: " prefix, so a reply of
    ''' "Timeout" becomes "Error 5532433: Timeout". If an exception occurs, the result is an empty
    ''' string, which callers must treat differently from "OK".
    ''' </summary>
    Function ExecuteCommand(SQL As String) As String
        Dim sResponse As String = ""
        Dim Original As String = SQL
        Try
            ' Every occurrence of "NaN" is replaced, including one inside a longer word or quoted
            ' value.
            SQL = SQL.Replace("NaN", "0") 'Make sure NaN is not in the SQL statement
            SQL = EncryptTripleDES(SQL, My.Settings.EncryptionKey) 'Encrypt the sql statement to send
            Dim sResult As String = Silo.ExecuteCommand(SQL) 'Send the command to the server
            sResult = DecryptTripleDES(sResult, My.Settings.EncryptionKey) 'The server will encrypt the data that it replies back to us
            sResponse = sResult 'The server sends back OK or NOT OK
            If sResult <> "OK" Then
                If sResult.ToUpper.Contains("DUPLICATE") = False Then
                    sResponse = "Error 5532433: " & sResult
                    Return sResponse
                End If
            End If
        Catch ex As Exception
            Debug.Print("Error 5532433: " & ex.Message, Original)
        End Try
        Return sResponse
    End Function
    ''' <summary>
    ''' Doubles single quotes so the text can sit inside a quoted SQL literal. Double quotes are
    ''' always removed and the result is always trimmed. Unless Script is set, "%" is dropped and
    ''' "&amp;" becomes "and"; unless IsMail is set, "?" becomes "."; when bCapture is set, hyphens
    ''' are removed. With default flags, " it's A &amp; B? " becomes "it''s A and B.".
    ''' </summary>
    Function CleanString(Raw As String, Optional IsMail As Boolean = False, Optional Script As Boolean = False, Optional bCapture As Boolean = False) As String 'Clean email a little.
        Dim sOutput As String = ""
        Try
            sOutput = Raw
            sOutput = sOutput.Replace("'", "''")
            If Script = False Then sOutput = sOutput.Replace("%", "") 'This represents the wildcard character in SQL
            If Script = False Then sOutput = sOutput.Replace("&", "and")
            If IsMail = False Then sOutput = sOutput.Replace("?", ".")
            sOutput = sOutput.Replace(Chr(34), "")
            If bCapture Then sOutput = sOutput.Replace("-", "") 'Special issue with registration numbers at home.
            sOutput = Trim(sOutput)
        Catch ex As Exception
        End Try
        Return sOutput
    End Function
    ''' <summary>
    ''' Clears the grid, applies a fixed read-only, full-row-select style, then adds one column per
    ''' Define entry. Stuff(2) and Stuff(3) are converted implicitly to a width and a Boolean, so
    ''' they must read like "80" and "True". An entry with fewer than four parts throws, which stops
    ''' column creation there and skips setting Tag.
    ''' </summary>
    Sub CreateGrid(dGrid As DataGridView, Define As String(), Optional GridType As String = "")
        dGrid.Rows.Clear()
        dGrid.Columns.Clear()
        With dGrid
            .GridColor = Color.LightGray
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToOrderColumns = False 'Makes sorting difficult if the user can reorder columns.
            .AllowUserToResizeColumns = False
            .EditMode = DataGridViewEditMode.EditProgrammatically
            .RowHeadersVisible = False
            .ColumnHeadersVisible = True
            .BackgroundColor = Color.White
            .DefaultCellStyle.BackColor = Color.White
            .DefaultCellStyle.ForeColor = Color.Black
            .DefaultCellStyle.SelectionBackColor = Color.Silver
            .DefaultCellStyle.SelectionForeColor = Color.Black
            .DefaultCellStyle.Font = New Font("Arial", 6.5, FontStyle.Regular, GraphicsUnit.Point, 1)
            .DefaultCellStyle.Padding = New Padding(6, 0, 0, 0)
            .DefaultCellStyle.WrapMode = DataGridViewTriState.True
            .AlternatingRowsDefaultCellStyle.BackColor = Color.LightSteelBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
            .AlternatingRowsDefaultCellStyle.SelectionBackColor = Color.Silver
            .AlternatingRowsDefaultCellStyle.SelectionForeColor = Color.Black
            .AlternatingRowsDefaultCellStyle.Font = New Font("Arial", 6.5, FontStyle.Regular, GraphicsUnit.Point, 1)
            .AlternatingRowsDefaultCellStyle.Padding = New Padding(6, 0, 0, 0)
            .AlternatingRowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .ScrollBars = ScrollBars.Vertical
        End With
        Try
            Dim Part As String = ""
            For Each Part In Define
                Dim Stuff As String() = Split(Part, ":")
                dGrid.Columns.Add(Stuff(0), Stuff(1)) 'Column name and caption
                ' The columns were cleared at the start, so this holds only for the column just
                ' added from the last entry. That column fills the remaining width, and its width
                ' field is ignored.
                If dGrid.Columns.Count - 1 = Define.Length - 1 Then
                    dGrid.Columns(dGrid.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                Else
                    dGrid.Columns(dGrid.Columns.Count - 1).Width = Stuff(2)
                End If
                dGrid.Columns(dGrid.Columns.Count - 1).Visible = Stuff(3)
            Next
            dGrid.Tag = GridType
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Each known State returns four entries in CreateGrid's format. Any other State falls through
    ''' and returns Nothing, and CreateGrid then fails inside its Try block when it loops over that
    ''' value.
    ''' </summary>
    Function GridDefinitions(State As String) As String()
        Try
            Select Case State
                Case "Devices"
                    Dim Def(3) As String
                    Def(0) = "xID:ID:80:False" 'Column Name, Caption, Width, Visible
                    Def(1) = "xClass:Type of device:250:True"
                    Def(2) = "xBrand:Brand or manufacturer:250:True"
                    Def(3) = "xQty:Number of devices:130:True"
                    Return Def
                Case "Costing"
                    Dim Def(3) As String
                    Def(0) = "xID:ID:80:False" 'Column Name, Caption, Width, Visible
                    Def(1) = "xDescription:I'm paying for ...:200:True"
                    Def(2) = "xOnceOff:Once off cost:90:True"
                    Def(3) = "xRecurring:Recurring cost:90:True"
                    Return Def
            End Select
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Turns each record into a string array and matches its first value against cell 0 of the
    ''' existing rows. A match overwrites that row in place; otherwise the array is appended, or
    ''' inserted at the top when Update is set. The grid needs at least as many columns as the query
    ''' returns fields. Returns True only when at least one record was read.
    ''' </summary>
    Function PopulateGrid(dGrid As DataGridView, SQL As String, Optional Big As Boolean = False, Optional Literal As Boolean = False, Optional Update As Boolean = False) As Boolean
        PopulateGrid = False
        Try 'Assumes that the first field/column is the ID and consequently the key field.
            Dim rsR As Recordset = RecordsetCreator(SQL)
            If rsR.EOF = False Then
                Dim Word As Integer = 0
                Do Until rsR.EOF = True
                    Dim bFound As Boolean = False
                    Dim strA(rsR.Fields.Count - 1) As String
                    Dim lngRow As Integer 'For loop variable when filling the contents of the actual row from the recordset.
                    For Word = 0 To rsR.Fields.Count - 1
                        Try
                            ' A field whose value cannot convert to a string, such as a database
                            ' null, throws here. The message is printed and that array entry stays
                            ' Nothing.
                            strA(Word) = rsR.Fields.Item(Word).Value
                            If rsR.Fields.Item(Word).Name.ToUpper.Contains("TIME") Then 'Must be a time field
                                ' Keeps only the clock part, so a field named "StartTime" holding
                                ' 14:05:09 on any date shows "14:05:09".
                                strA(Word) = Format(CDate(rsR.Fields.Item(Word).Value), "HH:mm:ss")
                            End If
                            ' Boolean fields arrive as "True" or "False". False shows as blank, or
                            ' as "No" when Literal is set, while True always shows as "Yes".
                            If strA(Word) = "False" Then
                                If Literal = True Then
                                    strA(Word) = "No"
                                Else
                                    strA(Word) = "" 'Initially it comes as a string literal, therefore convert to empty string
                                End If
                            End If
                            If strA(Word) = "True" Then strA(Word) = "Yes" 'Initially it comes as a string literal
                        Catch ex As Exception
                            Debug.Print(ex.Message)
                        End Try
                    Next
                    ' Checks every existing row for each record, so repeated calls refresh rows
                    ' rather than duplicating them.
                    For lngRow = 0 To dGrid.RowCount - 1
                        If dGrid.Rows(lngRow).Cells(0).Value = strA(0) Then
                            bFound = True 'This field already exists in the grid. Update all of the cells with the associated values.
                            For Word = 0 To rsR.Fields.Count - 1
                                dGrid.Rows(lngRow).Cells(Word).Value = strA(Word) 'Update the grid with the content of the recordset.
                            Next
                            Exit For
                        End If
                    Next
                    If bFound = False Then 'Add new record to the grid in this new row.
                        If Update = False Then
                            dGrid.Rows.Add(strA)
                            ' Big rows are three times the default height, so wrapped text has
                            ' room to show.
                            If Big Then dGrid.Rows(dGrid.RowCount - 1).Height = dGrid.Rows(dGrid.RowCount - 1).Height * 3
                        Else
                            dGrid.Rows.Insert(0, strA)
                            If Big Then dGrid.Rows(0).Height = dGrid.Rows(0).Height * 3
                        End If
                    End If
                    rsR.MoveNext()
                Loop
                PopulateGrid = True
            End If
            ' Exceptions from here or from reading an unusable recordset are swallowed, and the
            ' result stays False.
            rsR.Close()
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Adds to the cell's existing items without clearing them, so calling this twice lists each
    ''' value twice.
    ''' </summary>
    Sub CreateGridCombo(Target As DataGridViewComboBoxCell, SQL As String, FieldName As String)
        Try
            Dim rsR As Recordset = RecordsetCreator(SQL)
            If rsR.EOF = False Then
                Do Until rsR.EOF = True
                    Target.Items.Add(rsR.Fields.Item(FieldName).Value)
                    rsR.MoveNext()
                Loop
            End If
            rsR.Close()
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same as CreateGridCombo but for a form ComboBox; existing items are also kept.
    ''' </summary>
    Sub CreateCombo(Target As ComboBox, SQL As String, FieldName As String)
        Try
            Dim rsR As Recordset = RecordsetCreator(SQL)
            If rsR.EOF = False Then
                Do Until rsR.EOF = True
                    Target.Items.Add(rsR.Fields.Item(FieldName).Value)
                    rsR.MoveNext()
                Loop
            End If
            rsR.Close()
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Only Criteria is cleaned, while TableName and FieldName go into the SQL as given. Returns
    ''' KeyField from the first matching row, or "0" when nothing matches or an error occurs. For
    ''' example, ("T", "Name", "ID", "it's") runs Select * From T Where Name = 'it''s'.
    ''' </summary>
    Function RetrieveValue(TableName As String, FieldName As String, KeyField As String, Criteria As String) As String
        Dim sResponse As String = ""
        Try
            Criteria = CleanString(Criteria)
            Dim SQL As String = "Select * From " & TableName & " Where " & FieldName & " = '" & Criteria & "'"
            Dim rsR As Recordset = RecordsetCreator(SQL)
            If rsR.EOF = False Then
                sResponse = rsR.Fields.Item(KeyField).Value
            End If
            rsR.Close()
        Catch ex As Exception
            fNode.Feedback("Error 8091: " & ex.Message)
        End Try
        If sResponse = "" Then sResponse = "0"
        Return sResponse
    End Function
    ''' <summary>
    ''' Runs the caller's SQL unchanged and reads FieldName from the first row only. If both bDate
    ''' and bTime are set, bDate wins. When there is no row or an error occurs, the result is "0".
    ''' </summary>
    Function RetrieveData(SQL As String, FieldName As String, Optional bDate As Boolean = False, Optional bTime As Boolean = False) As String 'Either a date or a time
        Dim sResponse As String = ""
        Try
            Dim rsR As Recordset = RecordsetCreator(SQL)
            If rsR.EOF = False Then
                If bDate Then
                    sResponse = Format(CDate(rsR.Fields.Item(FieldName).Value), "dd/MM/yyyy")
                Else
                    If bTime Then
                        sResponse = Format(CDate(rsR.Fields.Item(FieldName).Value), "dd/MM/yyyy HH:mm:ss")
                    Else
                        sResponse = rsR.Fields.Item(FieldName).Value
                    End If
                End If
            End If
            rsR.Close()
        Catch ex As Exception
            fNode.Feedback("Error 8091: " & ex.Message)
        End Try
        If sResponse = "" Then sResponse = 0
        ' Lets the form process pending messages before the value is returned.
        Application.DoEvents()
        Return sResponse
    End Function
    ''' <summary>
    ''' Finds or creates a row. When no row matches, it inserts one with only FieldName set, then
    ''' queries again to read KeyField from the new row. Unlike RetrieveValue, it returns an empty
    ''' string rather than "0" for empty criteria.
    ''' </summary>
    Function RetrieveValueWithInput(TableName As String, FieldName As String, KeyField As String, Criteria As String) As String
        Dim sResponse As String = ""
        Try
            Criteria = CleanString(Criteria)
            If Criteria = "" Then Return sResponse
            Dim SQL As String = "Select * From " & TableName & " Where " & FieldName & " = '" & Criteria & "'"
            Dim rsR As Recordset = RecordsetCreator(SQL)
            If rsR.EOF Then
                ExecuteCommand("Insert Into " & TableName & " (" & FieldName & ") Values ('" & Criteria & "')")
                ' The second query is what yields KeyField for the new row. If the insert failed,
                ' this recordset is still at EOF and the next read throws, so the exception is
                ' sent to fNode.Feedback and an empty string is returned.
                rsR = RecordsetCreator(SQL) 'Check again
            End If
            sResponse = rsR.Fields.Item(KeyField).Value
            rsR.Close()
        Catch ex As Exception
            fNode.Feedback("Error F-300: " & ex.Message)
        End Try
        Return sResponse
    End Function
End Module
