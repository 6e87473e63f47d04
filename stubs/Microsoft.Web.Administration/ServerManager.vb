' Stand-in for IIS's Microsoft.Web.Administration, which is not to be had here. It keeps only the
' members that Installer1 calls and works on applicationHost.config in the working directory.
Public Class ServerManager
    Private Const path As String = "applicationHost.config"
    Private ReadOnly document As XDocument = If(IO.File.Exists(path), XDocument.Load(path), New XDocument(New XElement("configuration")))

    Public ReadOnly Property ApplicationPools As ApplicationPoolCollection
        Get
            Return New ApplicationPoolCollection(ConfigurationElement.Child(document.Root, "system.applicationHost/applicationPools"))
        End Get
    End Property

    Public Function GetWebConfiguration(ByVal siteName As String) As Configuration
        ' The real GetWebConfiguration gives the site's web.config, but this stub finds or adds a
        ' location element with that path inside applicationHost.config.
        Dim location As XElement = document.Root.Elements("location").FirstOrDefault(Function(e) CStr(e.Attribute("path")) = siteName)
        If location Is Nothing Then
            location = New XElement("location", New XAttribute("path", siteName))
            document.Root.Add(location)
        End If
        Return New Configuration(location)
    End Function

    Public Sub CommitChanges()
        document.Save(path)
    End Sub
End Class

Public Class Configuration
    Private ReadOnly location As XElement

    Friend Sub New(ByVal location As XElement)
        Me.location = location
    End Sub

    Public Function GetSection(ByVal sectionPath As String) As ConfigurationSection
        Return New ConfigurationSection(ConfigurationElement.Child(location, sectionPath))
    End Function
End Class

Public Class ConfigurationElement
    Friend ReadOnly Element As XElement

    Friend Sub New(ByVal element As XElement)
        Me.Element = element
    End Sub

    ''' <summary>
    ''' This indexer can only be set here, whereas the real ConfigurationElement indexer can also be
    ''' read.
    ''' </summary>
    Default Public WriteOnly Property Item(ByVal attributeName As String) As Object
        Set(ByVal value As Object)
            Element.SetAttributeValue(attributeName, value)
        End Set
    End Property

    ' Finds or makes the child elements along a path such as "system.webServer/staticContent".
    Friend Shared Function Child(ByVal parent As XElement, ByVal childPath As String) As XElement
        For Each name As String In childPath.Split("/"c)
            Dim found As XElement = parent.Element(name)
            If found Is Nothing Then
                found = New XElement(name)
                parent.Add(found)
            End If
            parent = found
        Next
        Return parent
    End Function
End Class

Public Class ConfigurationSection
    Inherits ConfigurationElement

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element)
    End Sub

    Public Function GetCollection() As ConfigurationElementCollection
        Return New ConfigurationElementCollection(Element)
    End Function
End Class

Public Class ConfigurationElementCollection
    Inherits ConfigurationElement

    ' The attribute that identifies each kind of entry, as IIS's schema names it.
    Private Shared ReadOnly keys As New Dictionary(Of String, String) From {{"add", "name"}, {"mimeMap", "fileExtension"}}

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element)
    End Sub

    Public Function CreateElement(ByVal elementName As String) As ConfigurationElement
        Return New ConfigurationElement(New XElement(elementName))
    End Function

    Public Sub Add(ByVal entry As ConfigurationElement)
        ' Only add and mimeMap entries are known here, so any other element name throws
        ' KeyNotFoundException, unlike the real class, which takes its keys from the IIS schema.
        Dim key As String = keys(entry.Element.Name.LocalName)
        Dim value As String = CStr(entry.Element.Attribute(key))
        If Element.Elements(entry.Element.Name).Any(Function(e) CStr(e.Attribute(key)) = value) Then
            Throw New InvalidOperationException("Cannot add duplicate collection entry: " & key & "=" & value)
        End If
        Element.Add(entry.Element)
    End Sub
End Class

Public Class ApplicationPoolCollection
    Inherits ConfigurationElementCollection

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element)
    End Sub

    Public Overloads Function Add(ByVal name As String) As ApplicationPool
        Dim pool As New ApplicationPool(New XElement("add", New XAttribute("name", name)))
        Add(pool)
        Return pool
    End Function
End Class

Public Class ApplicationPool
    Inherits ConfigurationElement

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element)
    End Sub

    Public WriteOnly Property Enable32BitAppOnWin64 As Boolean
        Set(ByVal value As Boolean)
            Me("enable32BitAppOnWin64") = value
        End Set
    End Property

    Public ReadOnly Property Failure As ApplicationPoolFailure
        Get
            Return New ApplicationPoolFailure(Child(Element, "failure"))
        End Get
    End Property

    Public ReadOnly Property ProcessModel As ApplicationPoolProcessModel
        Get
            Return New ApplicationPoolProcessModel(Child(Element, "processModel"))
        End Get
    End Property
End Class

Public Class ApplicationPoolFailure
    Inherits ConfigurationElement

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element)
    End Sub

    Public WriteOnly Property RapidFailProtection As Boolean
        Set(ByVal value As Boolean)
            Me("rapidFailProtection") = value
        End Set
    End Property
End Class

Public Class ApplicationPoolProcessModel
    Inherits ConfigurationElement

    Friend Sub New(ByVal element As XElement)
        MyBase.New(element)
    End Sub

    Public WriteOnly Property IdentityType As ProcessModelIdentityType
        Set(ByVal value As ProcessModelIdentityType)
            Me("identityType") = value
        End Set
    End Property
End Class

Public Enum ProcessModelIdentityType
    ''' <summary>
    ''' Only LocalSystem is defined here; the real enum also has LocalService, NetworkService,
    ''' SpecificUser and ApplicationPoolIdentity.
    ''' </summary>
    LocalSystem = 0
End Enum
