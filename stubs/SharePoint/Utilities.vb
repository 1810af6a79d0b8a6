' Stands in for the SharePoint server object model (Microsoft.SharePoint.Utilities): encoding and formatting helpers.

Namespace Microsoft.SharePoint.Utilities

    Public NotInheritable Class SPEncode
        Public Shared Function HtmlEncode(s As String) As String
            Return HttpUtility.HtmlEncode(s)
        End Function

        ''' <summary>Decodes the escapes of a url (%20 and the like), leaving "+" as it is.</summary>
        Public Shared Function UrlDecodeAsUrl(s As String) As String
            Return If(s Is Nothing, Nothing, Uri.UnescapeDataString(s))
        End Function
    End Class

    Public NotInheritable Class SPUtility
        ''' <summary>A size in bytes as SharePoint shows it: "512 B", "1.5 KB", "2.3 MB", "1.1 GB".</summary>
        Public Shared Function FormatSize(size As Long) As String
            Dim units = {"B", "KB", "MB", "GB", "TB"}
            Dim v As Double = size, i = 0
            While v >= 1024 AndAlso i < units.Length - 1
                v /= 1024
                i += 1
            End While
            Return If(i = 0, size.ToString(CultureInfo.InvariantCulture) & " B", v.ToString("0.#", CultureInfo.InvariantCulture) & " " & units(i))
        End Function

        ''' <summary>Resolves "$Resources:file,key" strings from the farm's &lt;Resource File Key Lcid Value/&gt; elements; other text comes back as given.</summary>
        Public Shared Function GetLocalizedString(source As String, defaultResourceFile As String, language As UInteger) As String
            If source Is Nothing OrElse Not source.StartsWith("$Resources:", StringComparison.OrdinalIgnoreCase) Then Return source
            Dim parts = source.Substring(11).Split(","c)
            Dim file = If(parts.Length > 1, parts(0), defaultResourceFile)
            Dim key = parts.Last().TrimEnd(";"c)
            Dim r = Root.Elements("Resource").Where(Function(x) String.Equals(x.S("File"), file, StringComparison.OrdinalIgnoreCase) AndAlso x.S("Key") = key)
            Dim m = If(r.FirstOrDefault(Function(x) x.I("Lcid") = language), r.FirstOrDefault())
            Return If(m Is Nothing, key, m.S("Value"))
        End Function
    End Class

    ''' <summary>Named string properties: the owner's &lt;Property Name Value/&gt; children.</summary>
    Public Class SPPropertyBag
        Private ReadOnly Owner As XElement

        Friend Sub New(owner As XElement)
            Me.Owner = owner
        End Sub

        Default Public Property Item(key As String) As String
            Get
                Return Owner.Elements("Property").FirstOrDefault(Function(p) String.Equals(p.S("Name"), key, StringComparison.OrdinalIgnoreCase))?.S("Value")
            End Get
            Set(value As String)
                Owner.Elements("Property").Where(Function(p) String.Equals(p.S("Name"), key, StringComparison.OrdinalIgnoreCase)).Remove()
                Owner.Add(New XElement("Property", New XAttribute("Name", key), New XAttribute("Value", value)))
            End Set
        End Property
    End Class

End Namespace
