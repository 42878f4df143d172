Imports System.Data.SQLite
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' The tables. A column holds the entity property of the same name; every table starts with
''' ID, GUID and the times, so those are set first when a row is read back.
''' </summary>
Friend Module Schema
    ''' <summary>
    ''' Fixed-width and zero-padded, so SQLite compares the stored text in date order, and seven
    ''' fraction digits keep the full tick precision that ParseExact in FromDb reads back exactly.
    ''' </summary>
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fffffff"
    ''' <summary>
    ''' Apart from ID and GUID, the columns have no declared type, so SQLite keeps each value with
    ''' the type it was bound with.
    ''' </summary>
    Private Const Head As String = "ID INTEGER PRIMARY KEY AUTOINCREMENT, GUID TEXT NOT NULL UNIQUE, CreateTime, ModifiTime, SiteGUID, UserGUID, Name, Content"
    ''' <summary>
    ''' These columns are shared by Site, User, Link, Module and Upload only; Post, Category and
    ''' Comment list the ones they use themselves.
    ''' </summary>
    Private Const Entry As String = ", IsDisable, IsUnaudited, IsDelete, SlugName, Intro, Note, ParentGUID, Meta"

    ''' <summary>
    ''' Both CreateSql and Columns read this text. Every column but ID must name a public property
    ''' of the entity, because Insert and Update read each one by that name.
    ''' </summary>
    Public ReadOnly Tables As New Dictionary(Of String, String) From {
        {"Site", Head & Entry & ", [Order], Setting, UserCount, CategoryCount, PostCount, CommentCount, ViewCount, AttachmentCount"},
        {"User", Head & Entry & ", Role, Password, Email, HomePage, NickName, Phone, Birthday, Gender, Homeplace, Resideplace, Avatar, AvatarSize, QQ, MSN, GTalk, WangWang, BaiduHi, Skype, PostCount, CommentCount, AttachmentCount"},
        {"Post", Head & ", Type, SlugName, Intro, Note, CatalogGUID, Tag, Status, IsClose, IsTop, CommentCount, AttachmentCount"},
        {"Category", Head & ", Type, Description, Image, PostCount"},
        {"Comment", Head & ", Type, PostGUID, Email, HomePage, Replay, IsSpam, IP, Agent"},
        {"Link", Head & Entry & ", [Order], ModuleGUID, IsHidden, IsWidget, IdName, Href, Target, Rss, Image, Rel"},
        {"Module", Head & Entry & ", [Order], Type, IsHidden, IsHideTitle, IsSystem, IsAuto, IsLock, IdName, Widget"},
        {"Upload", Head & Entry & ", [Order], OriginalName, ThumbGUID, ContentType, IsThumb, Type, Size, PostGUID, ViewCount, DownloadCount"}}

    ''' <summary>
    ''' The column names of a table, ID first.
    ''' </summary>
    Public Function Columns(ByVal Table As String) As List(Of String)
        ' A new list is built on each call, so callers such as Insert may remove items. An unknown
        ' table throws KeyNotFoundException.
        Columns = New List(Of String)
        For Each c As String In Tables(Table).Split(","c)
            ' The first word of each comma-separated piece, with brackets stripped: "ID INTEGER
            ' PRIMARY KEY AUTOINCREMENT" gives "ID" and "[Order]" gives "Order". A definition must
            ' therefore contain no comma.
            Columns.Add(c.Trim.Split(" "c)(0).Trim("["c, "]"c))
        Next
    End Function

    Public Function CreateSql() As String
        CreateSql = ""
        For Each t As String In Tables.Keys
            ' There is no IF NOT EXISTS, so a table that already exists makes the script fail.
            CreateSql &= "CREATE TABLE [" & t & "] (" & Tables(t) & ");" & vbLf
        Next
    End Function

    ''' <summary>
    ''' Guids are stored as text, times as sortable text, flags and enums as integers.
    ''' </summary>
    Public Function ToDb(ByVal v As Object) As Object
        ' The Guid text form is the same one that New Guid parses in FromDb, and the same one List
        ' builds for tag patterns.
        If TypeOf v Is Guid Then Return v.ToString
        If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        If TypeOf v Is [Enum] Then Return CInt(v)
        Return v
    End Function

    Public Function FromDb(ByVal v As Object, ByVal Type As Type) As Object
        If Type Is GetType(String) Then Return If(IsDBNull(v), "", CStr(v))
        ' String is handled first, so a NULL text column becomes "" rather than Nothing. A NULL of
        ' a value type becomes its default, such as Guid.Empty, Date.MinValue, 0 or False.
        If IsDBNull(v) Then Return Activator.CreateInstance(Type)
        If Type Is GetType(Guid) Then Return New Guid(CStr(v))
        If Type Is GetType(Date) Then Return Date.ParseExact(CStr(v), DateFormat, CultureInfo.InvariantCulture)
        If Type.IsEnum Then Return [Enum].ToObject(Type, CInt(v))
        ' This covers integers, which SQLite returns as Int64 and which are narrowed here, and
        ' flags stored as 1 or 0.
        Return Convert.ChangeType(v, Type)
    End Function

    ''' <summary>
    ''' The property as the entity's own class declares it, so a shadowing property wins.
    ''' </summary>
    Public Function Member(ByVal Type As Type, ByVal Name As String) As PropertyInfo
        ' Each level is asked only for its own properties, and the walk goes upward, so the most
        ' derived one wins. A plain GetProperty can throw AmbiguousMatchException when a Shadows
        ' property hides a base one of the same name.
        Do Until Type Is Nothing
            Member = Type.GetProperty(Name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            If Member IsNot Nothing Then Return Member
            Type = Type.BaseType
        Loop
        Return Nothing
    End Function
End Module

''' <summary>
''' The rows of one table that belong to a list: those of the current site and, for posts and
''' categories, of the list's type. Values are read through the entities' public getters and set
''' through their setters.
''' </summary>
Friend Class Rows(Of T As Class)
    Private ReadOnly Container As Container
    Private ReadOnly Table As String
    ''' <summary>
    ''' Raw SQL added to every query; it stays fixed for this instance.
    ''' </summary>
    Private ReadOnly Filter As String
    ''' <summary>
    ''' It must not be empty, since Read and List always append " ORDER BY " before it.
    ''' </summary>
    Private ReadOnly Order As String
    ''' <summary>
    ''' The columns matched by the "Search" key in List.
    ''' </summary>
    Private ReadOnly Search As String()
    ''' <summary>
    ''' Called once for each row read.
    ''' </summary>
    Private ReadOnly Create As Func(Of T)

    Public Sub New(ByVal Container As Container, ByVal Table As String, ByVal Filter As String, ByVal Order As String, ByVal Search As String(), ByVal Create As Func(Of T))
        Me.Container = Container
        Me.Table = Table
        Me.Filter = Filter
        Me.Order = Order
        Me.Search = Search
        Me.Create = Create
    End Sub

    ''' <summary>
    ''' The conditions every query of this list starts with.
    ''' </summary>
    Private Function Scope(ByVal Values As List(Of Object)) As List(Of String)
        Scope = New List(Of String)
        ' Values is shared so that placeholder numbers continue. In Update the SET values come
        ' first, so with three of them SiteGUID becomes @p3.
        If Table <> "Site" Then Where(Scope, Values, "SiteGUID={0}", Container.Site.GUID)
        If Filter <> "" Then Scope.Add(Filter)
    End Function

    Private Shared Sub Where(ByVal Conditions As List(Of String), ByVal Values As List(Of Object), ByVal Condition As String, ByVal Value As Object)
        ' The placeholder is named after the number of values already held, so names stay in step
        ' with positions: with two values present, "[Key]={0}" becomes "[Key]=@p2".
        Conditions.Add(String.Format(Condition, "@p" & Values.Count))
        Values.Add(Value)
    End Sub

    Private Shared Function Clause(ByVal Conditions As List(Of String)) As String
        Return If(Conditions.Count = 0, "", " WHERE " & String.Join(" AND ", Conditions))
    End Function

    ''' <summary>
    ''' The rows that meet Condition, where {0} stands for Value; Nothing means all rows.
    ''' </summary>
    Public Function Read(ByVal Condition As String, ByVal Value As Object) As List(Of T)
        Dim values As New List(Of Object)
        Dim conditions = Scope(values)
        If Condition IsNot Nothing Then Where(conditions, values, Condition, Value)
        Return Read(Clause(conditions) & " ORDER BY " & Order, values)
    End Function

    Private Function Read(ByVal Sql As String, ByVal Values As List(Of Object)) As List(Of T)
        Read = New List(Of T)
        ' SELECT * returns the columns in table order. Any column without a writable property of
        ' that name is skipped.
        Using r = Container.Command("SELECT * FROM [" & Table & "]" & Sql, Values).ExecuteReader
            While r.Read
                Dim e = Create()
                For i As Integer = 0 To r.FieldCount - 1
                    Dim p = Member(e.GetType, r.GetName(i))
                    If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(e, FromDb(r.GetValue(i), p.PropertyType), Nothing)
                Next
                Read.Add(e)
            End While
        End Using
    End Function

    Public Function First(ByVal Condition As String, ByVal Value As Object) As T
        Dim found = Read(Condition, Value)
        ' All matching rows are read, and Nothing is returned when there are none.
        Return If(found.Count = 0, Nothing, found(0))
    End Function

    Public Function Load(ByVal ID As Integer) As T
        ' The lookup stays inside the site scope and Filter, so the ID of a row from another site
        ' or type gives Nothing.
        Return First("ID={0}", ID)
    End Function

    Public Function Load(ByVal GUID As Guid) As T
        Return First("GUID={0}", GUID)
    End Function

    Public Function Del(ByVal Key As String, ByVal Value As Object) As Boolean
        Dim values As New List(Of Object)
        Dim conditions = Scope(values)
        Where(conditions, values, "[" & Key & "]={0}", Value)
        ' True when at least one row went. If Key is not unique, every matching row in scope is
        ' deleted.
        Return Container.Command("DELETE FROM [" & Table & "]" & Clause(conditions), values).ExecuteNonQuery > 0
    End Function

    ''' <summary>
    ''' Writes a new row and gives the entry its ID; an empty GUID, site, author or time is filled
    ''' in first.
    ''' </summary>
    Public Function Insert(ByVal Entry As T) As Boolean
        ' Casting to Object makes these member accesses late-bound, so T must have GUID, SiteGUID,
        ' UserGUID, CreateTime, ModifiTime and ID at run time. Entry itself is changed in place.
        Dim e As Object = Entry
        If e.GUID = Guid.Empty Then e.GUID = Guid.NewGuid
        If e.SiteGUID = Guid.Empty Then e.SiteGUID = Container.Site.GUID
        If e.UserGUID = Guid.Empty AndAlso Container.User IsNot Nothing Then e.UserGUID = Container.User.GUID
        If e.CreateTime = Date.MinValue Then e.CreateTime = Now
        ' ModifiTime copies CreateTime after that may have been filled in.
        If e.ModifiTime = Date.MinValue Then e.ModifiTime = e.CreateTime
        Dim names = Columns(Table)
        ' ID is left out so that AUTOINCREMENT assigns it.
        names.RemoveAt(0)
        Dim params As New List(Of String), values As New List(Of Object)
        For Each c As String In names
            params.Add("@p" & values.Count)
            ' A column without a matching property makes Member return Nothing, and then this call
            ' throws.
            values.Add(Member(e.GetType, c).GetValue(e, Nothing))
        Next
        Container.Command("INSERT INTO [" & Table & "] ([" & String.Join("], [", names) & "]) VALUES (" & String.Join(", ", params) & ")", values).ExecuteNonQuery()
        ' The ID is read from the same connection right after the insert. CInt throws
        ' OverflowException above Int32.MaxValue.
        e.ID = CInt(Container.Connection.LastInsertRowId)
        ' Failures surface as exceptions, so the result is True whenever the method returns.
        Return True
    End Function

    ''' <summary>
    ''' Overwrites every column but ID and GUID of the row whose Key column holds Value.
    ''' </summary>
    Public Function Update(ByVal Key As String, ByVal Value As Object, ByVal Entry As T) As Boolean
        Dim sets As New List(Of String), values As New List(Of Object)
        For Each c As String In Columns(Table)
            ' The SET pairs are built with Where so that their placeholders are numbered from @p0.
            If c <> "ID" AndAlso c <> "GUID" Then Where(sets, values, "[" & c & "]={0}", Member(Entry.GetType, c).GetValue(Entry, Nothing))
        Next
        Dim conditions = Scope(values)
        Where(conditions, values, "[" & Key & "]={0}", Value)
        ' Rows outside the site scope or Filter are left unchanged and give False.
        Return Container.Command("UPDATE [" & Table & "] SET " & String.Join(", ", sets) & Clause(conditions), values).ExecuteNonQuery > 0
    End Function

    Public Function InsertorUpdate(ByVal Entry As T) As Boolean
        Dim e As Object = Entry
        ' This makes two separate statements. An entry with Guid.Empty matches no stored row, so
        ' it is inserted and receives a new GUID.
        If Load(CType(e.GUID, Guid)) Is Nothing Then Return Insert(Entry)
        Return Update("GUID", e.GUID, Entry)
    End Function

    ''' <summary>
    ''' Fills the list's Items with the rows that match every filter in Params, newest posts and
    ''' comments first. With a PageSize above 0 only page Page is read, and a UrlRegex builds the
    ''' PageBar. True when a row matched.
    ''' </summary>
    Public Function List(ByVal Target As Core.BaseList(Of T), ByVal Params As Dictionary(Of String, Object)) As Boolean
        Dim values As New List(Of Object)
        Dim conditions = Scope(values)
        Dim names = Columns(Table)
        For Each key As String In Params.Keys
            Dim v = Params(key)
            ' Keys that are neither a case below nor a column name, such as PageSize or UrlRegex,
            ' add no condition.
            If v Is Nothing Then Continue For
            Select Case key
                Case "Search"
                    ' Every listed column shares one placeholder. With Search holding Name and
                    ' Content, the text is "([Name] LIKE @p1 OR [Content] LIKE @p1)", bound to
                    ' "%v%".
                    Where(conditions, values, "([" & String.Join("] LIKE {0} OR [", Search) & "] LIKE {0})", "%" & v & "%")
                Case "DateBetween"
                    Where(conditions, values, "CreateTime>={0}", v)
                Case "DateAnd"
                    Where(conditions, values, "CreateTime<{0}", v)
                Case "DateYMD", "DateYM", "DateY"
                    ' The time of day is dropped, and the range is half-open. DateYM on the 15th
                    ' of a month at 14:00 covers midnight on the 1st of that month up to, but not
                    ' including, the 1st of the next month.
                    Dim d As Date = CDate(v).Date
                    If key = "DateYM" Then d = New Date(d.Year, d.Month, 1)
                    If key = "DateY" Then d = New Date(d.Year, 1, 1)
                    Where(conditions, values, "CreateTime>={0}", d)
                    Where(conditions, values, "CreateTime<{0}", If(key = "DateY", d.AddYears(1), If(key = "DateYM", d.AddMonths(1), d.AddDays(1))))
                Case "TagGUID"
                    ' Tag holds "|"-joined GUIDs. Wrapping it in pipes lets the first and last
                    ' tags match too: "a|b" becomes "|a|b|", which matches "%|b|%".
                    Where(conditions, values, "('|' || Tag || '|') LIKE {0}", "%|" & v.ToString & "|%")
                Case "PostStatus"
                    ' Restricts by the status of the post that each row points to.
                    Where(conditions, values, "PostGUID IN (SELECT GUID FROM Post WHERE Status={0})", v)
                Case "IdName"
                    Where(conditions, values, "lower(IdName)=lower({0})", v)
                Case Else
                    ' "Date" is excluded even if it names a column.
                    If key <> "Date" AndAlso names.Contains(key) Then Where(conditions, values, "[" & key & "]={0}", v)
            End Select
        Next
        Dim sql = Clause(conditions)
        Dim size, page As Integer
        ' When PageSize is missing or not numeric, size stays 0 and every matching row is read.
        If Params.ContainsKey("PageSize") AndAlso IsNumeric(Params("PageSize")) Then size = CInt(Params("PageSize"))
        page = 1
        ' A Page below 2 or not numeric leaves page at 1.
        If Params.ContainsKey("Page") AndAlso IsNumeric(Params("Page")) AndAlso CInt(Params("Page")) > 1 Then page = CInt(Params("Page"))
        Dim limit = ""
        If size > 0 Then
            ' The count uses the same conditions and values without LIMIT, so PageBar gets the
            ' total number of matches.
            Dim count = CInt(Container.Command("SELECT COUNT(*) FROM [" & Table & "]" & sql, values).ExecuteScalar)
            If Params.ContainsKey("UrlRegex") AndAlso Params("UrlRegex") IsNot Nothing Then
                Dim paths As ItemConfig(Of Item) = Container.ActionSplitConfig.Clone
                If Params.ContainsKey("PathRegexConfig") AndAlso Params("PathRegexConfig") IsNot Nothing Then paths = Params("PathRegexConfig")
                Dim defaultUrl = If(paths.ContainsKey("{%DefaultUrl%}"), paths("{%DefaultUrl%}").Value, "")
                Target.PageBar.Make(size, page, count, 10, CStr(Params("UrlRegex")), paths, defaultUrl)
            End If
            ' Page 3 with a size of 10 gives " LIMIT 10 OFFSET 20".
            limit = " LIMIT " & size & " OFFSET " & (page - 1) * size
        End If
        Target.Items = Read(sql & " ORDER BY " & Order & limit, values)
        ' A page past the end gives False even when other pages hold rows.
        Return Target.Items.Count > 0
    End Function
End Class
