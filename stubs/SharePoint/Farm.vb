' Stands in for the SharePoint server object model: the farm itself, kept in memory as the XML document read
' at first use from the file that the environment variable SPFR_FARM_FILE names (see SampleFarm.xml), and read
' again when the variable names another file or the file (or its saved writes) changed on disk since.
' Every object of the model wraps one element of that document; its simple properties are the element's
' attributes of the same name (Title="..." fills SPWeb.Title). Writes the jobs make change the document and
' are saved to "<farm file>.saved.xml", which later runs read instead of the farm file while it is the newer;
' published file contents go under "<farm file>.files/". Without SPFR_FARM_FILE, SampleFarm.xml beside this
' assembly is read. The user the program runs as (for permission checks) is SPFR_CURRENT_USER, else the farm's
' CurrentUser attribute, else the machine's user name.

Namespace Microsoft.SharePoint

    Friend Interface IFarmObject
        ReadOnly Property Element As XElement
    End Interface

    Friend Module FarmStore
        Private _doc As XDocument
        Private _docFile As String
        Private _docStamp As String
        Private ReadOnly _lock As New Object

        Friend ReadOnly Property FarmFile As String
            Get
                Dim f = Environment.GetEnvironmentVariable("SPFR_FARM_FILE")
                If String.IsNullOrEmpty(f) Then f = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleFarm.xml")
                Return f
            End Get
        End Property

        Friend ReadOnly Property SavedFile As String
            Get
                Return FarmFile & ".saved.xml"
            End Get
        End Property

        ''' <summary>When the farm file and its saved writes were last written.</summary>
        Private Function StampOf(f As String) As String
            Return File.GetLastWriteTimeUtc(f).Ticks & "/" & File.GetLastWriteTimeUtc(f & ".saved.xml").Ticks
        End Function

        ''' <summary>The farm element; the file is read at first use, and again when SPFR_FARM_FILE names another file or the file changed since.</summary>
        Friend ReadOnly Property Root As XElement
            Get
                SyncLock _lock
                    Dim f = FarmFile
                    Dim stamp = StampOf(f)
                    If _doc Is Nothing OrElse _docFile <> f OrElse _docStamp <> stamp Then
                        _docFile = f
                        _docStamp = stamp
                        If Not File.Exists(f) Then Throw New FileNotFoundException("The SharePoint farm file was not found (set SPFR_FARM_FILE).", f)
                        If File.Exists(SavedFile) AndAlso File.GetLastWriteTimeUtc(SavedFile) >= File.GetLastWriteTimeUtc(f) Then f = SavedFile
                        _doc = XDocument.Load(f)
                        Try
                            ContentDatabaseWriter.WriteAll(_doc.Root)
                        Catch
                        End Try
                    End If
                    Return _doc.Root
                End SyncLock
            End Get
        End Property

        ''' <summary>Saves the farm with the changes made, beside the farm file.</summary>
        Friend Sub Save()
            SyncLock _lock
                If _doc Is Nothing Then Return
                _doc.Save(_docFile & ".saved.xml")
                _docStamp = StampOf(_docFile)
                ContentDatabaseWriter.WriteAll(_doc.Root)
            End SyncLock
        End Sub

        ''' <summary>Forgets the farm, so that the next use reads the file again.</summary>
        Friend Sub Reset()
            SyncLock _lock
                _doc = Nothing
            End SyncLock
        End Sub

        ''' <summary>The login of the user the program runs as (SPFR_CURRENT_USER, else the farm's CurrentUser).</summary>
        Friend ReadOnly Property CurrentLogin As String
            Get
                Dim u = Environment.GetEnvironmentVariable("SPFR_CURRENT_USER")
                If String.IsNullOrEmpty(u) Then u = Root.S("CurrentUser")
                If String.IsNullOrEmpty(u) Then u = Environment.UserName
                Return u
            End Get
        End Property

        <Extension> Friend Function S(e As XElement, name As String, Optional def As String = "") As String
            Dim a = e?.Attribute(name)
            Return If(a Is Nothing, def, a.Value)
        End Function

        <Extension> Friend Function I(e As XElement, name As String, Optional def As Integer = 0) As Integer
            Dim v As Integer
            Return If(Integer.TryParse(e.S(name), NumberStyles.Integer, CultureInfo.InvariantCulture, v), v, def)
        End Function

        <Extension> Friend Function B(e As XElement, name As String) As Boolean
            Return String.Equals(e.S(name), "true", StringComparison.OrdinalIgnoreCase)
        End Function

        <Extension> Friend Function D(e As XElement, name As String) As DateTime
            Return ToDate(e.S(name))
        End Function

        <Extension> Friend Function G(e As XElement, name As String) As Guid
            Dim v As Guid
            Return If(Guid.TryParse(e.S(name), v), v, Guid.Empty)
        End Function

        <Extension> Friend Function Kids(e As XElement, name As String) As IEnumerable(Of XElement)
            If e Is Nothing Then Return Enumerable.Empty(Of XElement)()
            Return e.Elements(name)
        End Function

        ''' <summary>The nearest enclosing element of that name (or the element itself).</summary>
        <Extension> Friend Function Up(e As XElement, name As String) As XElement
            Return e?.AncestorsAndSelf(name).FirstOrDefault()
        End Function

        Friend Function ToDate(s As String) As DateTime
            Dim v As DateTime
            If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, v) Then Return v
            Return DateTime.MinValue
        End Function

        ''' <summary>Fills the object's writable properties from the element's attributes of the same names.</summary>
        Friend Sub Bind(o As Object, e As XElement)
            If e Is Nothing Then Return
            Dim t = o.GetType()
            For Each a In e.Attributes()
                Dim p = t.GetProperty(a.Name.LocalName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If p Is Nothing OrElse Not p.CanWrite OrElse p.GetIndexParameters().Length > 0 Then Continue For
                ' Only auto-properties (with a backing field) are filled: properties with code of their own keep their rules.
                If FindField(t, "_" & p.Name) Is Nothing Then Continue For
                Dim v = Convert(a.Value, p.PropertyType)
                If v IsNot Nothing Then p.SetValue(o, v, Nothing)
            Next
        End Sub

        Private Function FindField(t As Type, name As String) As FieldInfo
            While t IsNot Nothing
                Dim f = t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                If f IsNot Nothing Then Return f
                t = t.BaseType
            End While
            Return Nothing
        End Function

        Friend Function Convert(s As String, t As Type) As Object
            Try
                If t Is GetType(String) OrElse t Is GetType(Object) Then Return s
                If t Is GetType(Boolean) Then Return String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) OrElse s = "1"
                If t Is GetType(DateTime) Then Return ToDate(s)
                If t Is GetType(Guid) Then Return New Guid(s)
                If t Is GetType(Uri) Then Return New Uri(s)
                If t Is GetType(Version) Then Return New Version(s)
                If t Is GetType(TimeSpan) Then Return TimeSpan.Parse(s, CultureInfo.InvariantCulture)
                If t.IsEnum Then Return [Enum].Parse(t, s.Replace("|", ","), True)
                Return System.Convert.ChangeType(s, t, CultureInfo.InvariantCulture)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>The server-relative path of an item (or folder) element.</summary>
        Friend Function ItemPath(it As XElement) As String
            Dim web = it.Up("Web"), list = it.Up("List")
            Dim p = If(list Is Nothing, web.S("ServerRelativeUrl"), Combine(web.S("ServerRelativeUrl"), list.S("Url")))
            For Each f In it.AncestorsAndSelf("Item").Reverse()
                p = Combine(p, f.S("Name", f.S("ID") & "_.000"))
            Next
            Return p
        End Function

        ''' <summary>Joins a url and a relative part with one slash.</summary>
        Friend Function Combine(a As String, b As String) As String
            If String.IsNullOrEmpty(b) Then Return a
            Return a.TrimEnd("/"c) & "/" & b.TrimStart("/"c)
        End Function

        ''' <summary>The path part of an absolute or server-relative url, without a trailing slash ("" for the root).</summary>
        Friend Function PathOf(url As String) As String
            Dim u As Uri = Nothing
            Dim p = If(Uri.TryCreate(url, UriKind.Absolute, u), u.AbsolutePath, url.Split("?"c)(0))
            Return Uri.UnescapeDataString(p).TrimEnd("/"c)
        End Function
    End Module

    ''' <summary>Base of every collection of the model: a live view of the farm's elements.</summary>
    Public Class SPBaseCollection
        Implements IEnumerable
        Friend Src As Func(Of IEnumerable)

        Friend Sub New(src As Func(Of IEnumerable))
            Me.Src = src
        End Sub

        Friend Function All() As List(Of Object)
            Return Src().Cast(Of Object)().ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function

        ''' <summary>The member at an index, with an id (Guid or number) or with a name, title, login or url.</summary>
        Friend Function At(key As Object) As Object
            Dim l = All()
            If TypeOf key Is Integer OrElse TypeOf key Is Short OrElse TypeOf key Is Long Then
                Dim n = CInt(key)
                If n < 0 OrElse n >= l.Count Then Throw New ArgumentOutOfRangeException("index")
                Return l(n)
            End If
            Dim k = System.Convert.ToString(key, CultureInfo.InvariantCulture)
            Dim ids = {"ID", "Id", "UniqueId"}
            Dim names = {"Title", "Name", "InternalName", "LoginName", "Url", "ServerRelativeUrl", "DisplayName"}
            Dim f = If(TypeOf key Is Guid, l.FirstOrDefault(Function(o) TypeOf o Is SPFarmObject AndAlso CType(o, SPFarmObject).IdOf() = CType(key, Guid)), Nothing)
            If f Is Nothing Then f = l.FirstOrDefault(Function(o) ids.Any(Function(n) Eq(TryCast(o, IFarmObject)?.Element.S(n), k, TypeOf key Is Guid)))
            If f Is Nothing Then f = l.FirstOrDefault(Function(o) names.Any(Function(n) Eq(TryCast(o, IFarmObject)?.Element.S(n), k, False)))
            If f Is Nothing Then Throw New ArgumentException("Value does not fall within the expected range.")
            Return f
        End Function

        Private Shared Function Eq(a As String, b As String, guid As Boolean) As Boolean
            If a = "" Then Return False
            If guid Then Return String.Equals(a.Trim("{"c, "}"c), b, StringComparison.OrdinalIgnoreCase)
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(a.TrimEnd("/"c).Split("/"c).Last(), b, StringComparison.OrdinalIgnoreCase) AndAlso a.Contains("/")
        End Function
    End Class

End Namespace
