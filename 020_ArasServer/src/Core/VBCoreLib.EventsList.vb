' Loads the ordered SERVER_EVENT rows for one item id and event name and keeps them as a fixed,
' read-only array of EventInfo records. Create is the only builder of a populated list: it runs a
' parameterized query, sizes the array to the row count and fills it in query order. If validation
' fails or no rows come back, it returns an empty list instead. Callers index or count the
' entries, turn them into Item XML elements with ToArrayList, or use ICacheable to get the ids
' whose change affects a cached copy.
Imports System.Xml
Imports Aras.IOME

Namespace Aras.Server.Core
    <Serializable()> _
    Friend Class EventsList
        Implements ICacheable
        <NonSerialized()> _
        Friend Shared EventListFromCacheId As String = "E6437CC44F5D4AD7AA4158DF262E86DF"
        ''' <summary>
        ''' Starts as a zero-length array, so the parameterless constructor gives an empty list with
        ''' Count 0 rather than Nothing.
        ''' </summary>
        Private ReadOnly _list As EventInfo() = New EventInfo(-1) {}

#Region "class constructors"

        ''' <summary>
        ''' ReDim takes the upper bound, not the size, so length 2 gives three slots (0 to 2);
        ''' Create passes the row count minus one for this reason.
        ''' </summary>
        Private Sub New(ByVal length As Integer)
            ReDim _list(length)
        End Sub

        Private Sub New()
        End Sub

#End Region

#Region "class properties"
        Default Friend ReadOnly Property Item(ByVal index As Integer) As EventInfo
            Get
                Return _list(index)
            End Get
        End Property

        Friend ReadOnly Property Count() As Integer
            Get
                Return _list.Length
            End Get
        End Property
#End Region


#Region "class strarters"

        ''' <summary>
        ''' Returns an empty list, never Nothing, when id or name is null or empty or when the query
        ''' finds no rows; otherwise entries follow SORT_ORDER.
        ''' </summary>
        Friend Shared Function Create(ByVal id As String, ByVal name As String, ByVal connection As IInnovatorDatabase) As EventsList
            ' validation 
            If (Not String.IsNullOrEmpty(id) AndAlso Not String.IsNullOrEmpty(name)) Then
                ' real code
                Dim sql As String = _
              " SELECT ID, SOURCE_ID, RELATED_ID, SERVER_EVENT " & _
              " FROM " + connection.GetTableName("SERVER_EVENT") & _
              " WHERE SOURCE_ID = @id" & _
              " AND SERVER_EVENT = @name " & _
              " ORDER BY SORT_ORDER "
                Dim params As InnovatorDBCommandParameterCollection = New InnovatorDBCommandParameterCollection()
                params.Add("@id", Core.InnovatorDataType.item_, id)
                params.Add("@name", Core.InnovatorDataType.string_, name)
                Dim rs As InnovatorDataSet = connection.ExecuteSelectCommand(sql, params)
                If (rs.RowsNumber <> 0) Then
                    Dim res As EventsList = New EventsList(rs.RowsNumber - 1)
                    Dim idx As Integer = 0
                    While Not rs.Eof
                        ' Each entry stores the requested name as its event rather than reading
                        ' SERVER_EVENT back; the WHERE clause filters on that name.
                        res._list(idx) = New EventInfo(rs, name)
                        idx += 1
                        rs.MoveNext()
                    End While
                    Return res
                End If
            End If
            Return New EventsList()
        End Function

#End Region

        ''' <summary>
        ''' Builds one unattached Item element per entry, all owned by a single fresh XmlDocument;
        ''' an empty list gives an empty ArrayList.
        ''' </summary>
        Friend Function ToArrayList() As ArrayList
            Dim res As ArrayList = New ArrayList(_list.Length)
            Dim doc As XmlDocument = XML.CreateNewXMLDocument()
            For i As Integer = 0 To _list.Length - 1
                res.Add(_list(i).ToXml(doc))
            Next
            Return res
        End Function

        ''' <summary>
        ''' Returns ids of items, whose handling can be affected by changes of the eventslist
        ''' </summary>
        Friend Function GetGuidsItemDependsOn() As String()
            ' Capacity is three per entry because each adds its id, related id and source id, in
            ' that order; two events give six strings, and duplicates are kept.
            Dim res As List(Of String) = New List(Of String)(3 * _list.Length)
            Dim len As Integer = _list.Length - 1
            For i As Integer = 0 To len
                Dim eventInfo As EventInfo = _list(i)
                res.Add(eventInfo.Id)
                res.Add(eventInfo.RelatedId)
                res.Add(eventInfo.SourceId)
            Next
            Return res.ToArray()
        End Function

        ''' <summary>
        ''' Explicit ICacheable implementation that only forwards, so cache code and direct callers
        ''' get the same array.
        ''' </summary>
        Private Function IOME_ICacheable_GetGuidsItemDependsOn() As String() Implements ICacheable.GetGuidsItemDependsOn
            Return Me.GetGuidsItemDependsOn()
        End Function

#Region "Nested type: EventInfo"

        ''' <summary>
        ''' Immutable record of one SERVER_EVENT row, serialized along with the enclosing list.
        ''' </summary>
        <Serializable()> _
        Friend Class EventInfo
            Private ReadOnly _serverEvent As String
            Private ReadOnly _id As String
            Private ReadOnly _sourceId As String
            Private ReadOnly _relatedId As String

            Friend Sub New(ByVal rs As IInnovatorDataSet, ByVal name As String)
                _serverEvent = name
                _id = rs.AsString("id", Nothing)
                _relatedId = rs.AsString("related_id", Nothing)
                _sourceId = rs.AsString("source_id", Nothing)
            End Sub

            Friend ReadOnly Property SourceId() As String
                Get
                    Return _sourceId
                End Get
            End Property

            Friend ReadOnly Property RelatedId() As String
                Get
                    Return _relatedId
                End Get
            End Property

            Friend ReadOnly Property Id() As String
                Get
                    Return _id
                End Get
            End Property

            ''' <summary>
            ''' Every attribute name except server_event has a leading underscore; the element is
            ''' created by doc but not appended to it.
            ''' </summary>
            Friend Function ToXml(ByVal doc As XmlDocument) As XmlElement
                Dim item As XmlElement = doc.CreateElement("Item")
                item.SetAttribute("server_event", _serverEvent)
                item.SetAttribute("_id", _id)
                item.SetAttribute("_related_id", _relatedId)
                item.SetAttribute("_source_id", _sourceId)
                Return item
            End Function
        End Class

#End Region
    End Class
End Namespace
