' Stand-in for ADODB, the COM library of ADO, which is not to be had here: only the members that FunctionBAS.vb and fNode.vb call.
' Recordset.Open reads a Stream that holds a recordset in ADO's XML persistence format.
Namespace Global.ADODB
    Public Enum StreamWriteEnum
        adWriteChar = 0
    End Enum

    Public Class Connection
    End Class

    Public Class Stream
        Private ReadOnly Text As New System.Text.StringBuilder
        Public Property Position As Integer

        Public Sub Open()
            Text.Clear()
            Position = 0
        End Sub

        Public Sub WriteText(Data As String, Optional Options As StreamWriteEnum = StreamWriteEnum.adWriteChar)
            Text.Append(Data)
            Position = Text.Length
        End Sub

        Friend Function ReadText() As String
            Return Text.ToString(Position, Text.Length - Position)
        End Function

        ''' <summary>
        ''' Close does nothing in this stub, where ADO closes the stream; here the written text
        ''' stays readable afterwards.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class Field
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Friend Sub New(Name As String, Value As Object)
            Me.Name = Name
            Me.Value = Value
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly Row As Field()

        Friend Sub New(Row As Field())
            Me.Row = Row
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Row.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If TypeOf Index Is String Then Return Row.First(Function(Column) String.Equals(Column.Name, Index, StringComparison.OrdinalIgnoreCase))
                Return Row(Index)
            End Get
        End Property
    End Class

    Public Class Recordset
        Private Rows As List(Of Field())
        Private Index As Integer

        Public Sub Open(Source As Object)
            Dim Xml As XDocument = XDocument.Parse(CType(Source, Stream).ReadText())
            Dim S As XNamespace = "uuid:BDC6E3F0-6DA3-11d1-A2A3-00C04FD626D1"
            Dim Dt As XNamespace = "uuid:C2F41010-65B3-11d1-A29F-00AA00C14882"
            Dim Rs As XNamespace = "urn:schemas-microsoft-com:rowset"
            Dim Columns = Xml.Descendants(S + "AttributeType").ToList()
            Rows = New List(Of Field())
            For Each Row As XElement In Xml.Descendants(CType("#RowsetSchema", XNamespace) + "row")
                Rows.Add(Columns.Select(Function(Column) New Field(If(Column.Attribute(Rs + "name"), Column.Attribute("name")).Value,
                    Typed(Row.Attribute(Column.Attribute("name").Value), Column.Element(S + "datatype").Attribute(Dt + "type").Value))).ToArray())
            Next
            Index = 0
        End Sub

        ''' <summary>
        ''' Values of int columns come back as Long in this stub, where ADO gives a 32-bit integer.
        ''' </summary>
        Private Shared Function Typed(Value As XAttribute, DataType As String) As Object
            If Value Is Nothing Then Return DBNull.Value
            Select Case DataType
                Case "int" : Return Long.Parse(Value.Value, Globalization.CultureInfo.InvariantCulture)
                Case "float" : Return Double.Parse(Value.Value, Globalization.CultureInfo.InvariantCulture)
                Case "boolean" : Return Value.Value = "1" OrElse Value.Value.ToLower() = "true"
                Case "dateTime" : Return Date.Parse(Value.Value, Globalization.CultureInfo.InvariantCulture)
                Case Else : Return Value.Value
            End Select
        End Function

        Private Function Opened() As List(Of Field())
            If Rows Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Return Rows
        End Function

        Public ReadOnly Property EOF As Boolean
            Get
                Return Index >= Opened().Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Opened()(Index))
            End Get
        End Property

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True.")
            Index += 1
        End Sub

        ''' <summary>
        ''' Closing a recordset that is already closed passes silently in this stub, unlike ADO,
        ''' which raises an error.
        ''' </summary>
        Public Sub Close()
            Rows = Nothing
        End Sub
    End Class
End Namespace
