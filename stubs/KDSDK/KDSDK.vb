' Stand-in for the SDK that the CAD host serves to its plug-ins through COM. It is not the host:
' it keeps one open scene, shared by every Appli, Scene and Catalog object, and answers only the
' calls that the plug-in makes. The host's part (loading and writing the scene, handing out a
' call-params block for an event) is the shared members marked "Host side".
'
' Scene file, plain UTF-8 text, one tab-separated record a line:
'   object  <id>  <parent id, 0 for a scene object>
'   info    <id>  <ObjectInfo name or field number>  <value>
'   keyword <name>  <value>
'   table   <number>  <column 1>  <column 2> ...
' CR, LF, tab and backslash inside a value are written as \r \n \t \\.

''' <summary>
''' Object fields. The plug-in also reads raw field numbers (85 to 88), so these stay clear of them.
''' </summary>
Public Enum ObjectInfo
    kObjectInfoCatalogCode = 1000
    INFO_TYPENAME
    INFO_REFERENCEDESIGNATION
    INFO_PRICE
    INFO_BASEPRICE
    INFO_MODEL
    INFO_WIDTH
    INFO_DEPTH
    INFO_HEIGHT
End Enum

Public Class Appli
    ' Call-params block -> object of its event (0 for the scene-wide event), and the same for sessions.
    Private Shared ReadOnly Blocks As New Dictionary(Of Integer, Integer)
    Friend Shared ReadOnly Sessions As New Dictionary(Of Integer, Integer)
    Private Shared LastId As Integer

    ''' <summary>
    ''' Host side: a call-params block for an event on objectId, or on the whole scene when 0.
    ''' </summary>
    Public Shared Function CallParamsFor(Optional ByVal objectId As Integer = 0) As Integer
        LastId += 1
        Blocks(LastId) = objectId
        Return LastId
    End Function

    ''' <summary>
    ''' A new session id for a block that the host handed out, else 0.
    ''' </summary>
    Public Function StartSessionFromCallParams(ByVal callParamsBlock As Integer) As Integer
        If Not Blocks.ContainsKey(callParamsBlock) Then Return 0
        LastId += 1
        Sessions(LastId) = Blocks(callParamsBlock)
        Return LastId
    End Function

    Public Function EndSession(ByVal sessionId As Integer) As Boolean
        Return Sessions.Remove(sessionId)
    End Function
End Class

Public Class Scene
    ' Object ids in file order, each object's parent and fields, the scene keywords.
    Private Shared ReadOnly Objects As New List(Of Integer)
    Private Shared ReadOnly Parents As New Dictionary(Of Integer, Integer)
    Private Shared ReadOnly Infos As New Dictionary(Of Integer, Dictionary(Of Integer, String))
    Private Shared ReadOnly Keywords As New Dictionary(Of String, String)

    ''' <summary>
    ''' Host side: replaces the open scene with the one in the reader.
    ''' </summary>
    Public Shared Sub Load(ByVal reader As TextReader)
        Objects.Clear() : Parents.Clear() : Infos.Clear() : Keywords.Clear() : Catalog.Tables.Clear()
        Dim line As String = reader.ReadLine()
        While line IsNot Nothing
            Dim f = line.Split(ControlChars.Tab).Select(AddressOf Unescape).ToArray()
            Select Case f(0)
                Case "object"
                    Objects.Add(CInt(f(1)))
                    Parents(CInt(f(1))) = CInt(f(2))
                    Infos(CInt(f(1))) = New Dictionary(Of Integer, String)
                Case "info"
                    Dim field As Integer
                    If Not Integer.TryParse(f(2), field) Then field = [Enum].Parse(GetType(ObjectInfo), f(2))
                    Infos(CInt(f(1)))(field) = f(3)
                Case "keyword"
                    Keywords(f(1)) = f(2)
                Case "table"
                    If Not Catalog.Tables.ContainsKey(CInt(f(1))) Then Catalog.Tables(CInt(f(1))) = New List(Of String())
                    Catalog.Tables(CInt(f(1))).Add(f.Skip(2).ToArray())
            End Select
            line = reader.ReadLine()
        End While
    End Sub

    ''' <summary>
    ''' Host side: writes the open scene in the format that Load reads.
    ''' </summary>
    Public Shared Sub Save(ByVal writer As TextWriter)
        For Each id In Objects
            writer.WriteLine(Record("object", id, Parents(id)))
            For Each field In Infos(id)
                Dim name As String = If([Enum].IsDefined(GetType(ObjectInfo), field.Key), CType(field.Key, ObjectInfo).ToString(), field.Key)
                writer.WriteLine(Record("info", id, name, field.Value))
            Next
        Next
        For Each keyword In Keywords
            writer.WriteLine(Record("keyword", keyword.Key, keyword.Value))
        Next
        For Each table In Catalog.Tables
            For Each row In table.Value
                writer.WriteLine(Record({"table", table.Key}.Concat(row).ToArray()))
            Next
        Next
        writer.Flush()
    End Sub

    Private Shared Function Record(ByVal ParamArray fields() As Object) As String
        Return String.Join(ControlChars.Tab, fields.Select(Function(field) Escape(CStr(field))))
    End Function

    Private Shared Function Escape(ByVal value As String) As String
        Return value.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
    End Function

    Private Shared Function Unescape(ByVal value As String) As String
        Dim sb As New StringBuilder()
        Dim i As Integer = 0
        While i < value.Length
            If value(i) = "\"c AndAlso i + 1 < value.Length Then
                i += 1
                Select Case value(i)
                    Case "r"c : sb.Append(vbCr)
                    Case "n"c : sb.Append(vbLf)
                    Case "t"c : sb.Append(vbTab)
                    Case Else : sb.Append(value(i))
                End Select
            Else
                sb.Append(value(i))
            End If
            i += 1
        End While
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Object -2 is the object of the session's event.
    ''' </summary>
    Private Shared Function Resolve(ByVal sessionId As Integer, ByVal objectId As Integer) As Integer
        If objectId = -2 Then Return Appli.Sessions(sessionId)
        Return objectId
    End Function

    Private Shared Function Children(ByVal parentId As Integer) As List(Of Integer)
        Return Objects.Where(Function(id) Parents(id) = parentId).ToList()
    End Function

    Public Function SceneGetObjectsNb(ByVal sessionId As Integer) As Integer
        Return Children(0).Count
    End Function

    Public Function SceneGetObjectId(ByVal sessionId As Integer, ByVal rank As Integer) As Integer
        Return Children(0)(rank - 1)
    End Function

    Public Function ObjectGetChildrenNb(ByVal sessionId As Integer, ByVal objectId As Integer, ByVal level As Integer) As Integer
        Return Children(Resolve(sessionId, objectId)).Count
    End Function

    Public Function ObjectGetChildId(ByVal sessionId As Integer, ByVal objectId As Integer, ByVal rank As Integer, ByVal level As Integer) As Integer
        Return Children(Resolve(sessionId, objectId))(rank - 1)
    End Function

    Public Function ObjectGetInfo(ByVal sessionId As Integer, ByVal objectId As Integer, ByVal info As Integer) As String
        Dim value As String = Nothing
        Infos(Resolve(sessionId, objectId)).TryGetValue(info, value)
        Return If(value, "")
    End Function

    Public Function ObjectSetInfo(ByVal sessionId As Integer, ByVal objectId As Integer, ByVal value As String, ByVal info As Integer) As Boolean
        Infos(Resolve(sessionId, objectId))(info) = value
        Return True
    End Function

    Public Function SceneGetKeywordInfo(ByVal sessionId As Integer, ByVal keyword As String) As String
        Dim value As String = Nothing
        Keywords.TryGetValue(keyword, value)
        Return If(value, "")
    End Function
End Class

Public Class Catalog
    ' Table number -> its lines, each a row of columns (column 1 first).
    Friend Shared ReadOnly Tables As New Dictionary(Of Integer, List(Of String()))

    ''' <summary>
    ''' The 1-based rank of the first line of the table whose column holds name, else 0. The
    ''' plug-in passes 0 and False for the host's other arguments.
    ''' </summary>
    Public Function TableGetLineRankFromName(ByVal sessionId As Integer, ByVal table As Integer, ByVal level As Integer, ByVal column As Integer, ByVal name As String, ByVal flag As Boolean) As Integer
        Dim lines As List(Of String()) = Nothing
        If Not Tables.TryGetValue(table, lines) Then Return 0
        Return lines.FindIndex(Function(row) row.Length >= column AndAlso row(column - 1) = name) + 1
    End Function

    ''' <summary>
    ''' The cell at that rank and column, "" where there is none.
    ''' </summary>
    Public Function TableGetLineInfo(ByVal sessionId As Integer, ByVal table As Integer, ByVal level As Integer, ByVal rank As Integer, ByVal column As Integer) As String
        Dim lines As List(Of String()) = Nothing
        If Not Tables.TryGetValue(table, lines) OrElse rank < 1 OrElse rank > lines.Count OrElse column > lines(rank - 1).Length Then Return ""
        Return lines(rank - 1)(column - 1)
    End Function
End Class
