''' <summary>
''' Wraps a Windows Forms tree node and reads its Tag into fields describing a plain server, a web,
''' a document library or a folder. The constructor chooses the kind. A Tag not starting with "&lt;"
''' is taken as an old-style server string. Any other Tag is loaded as XML, and its first web,
''' doclib or folder element is passed to processWeb or processDocLibOrFolder. Those helpers fill
''' the fields that nodePath, serverPath and IsPictureLibrary later read, so these properties only
''' reflect what the constructor found.
''' </summary>
Public Class SPTreeNode


    Private Enum node_Type
        list
        web
        folder
        other
    End Enum

    Private siteAddress As String
    Private niceSiteName As String
    Private url As String
    Private title As String

    Public server As String
    Public listName As String
    Public metadatanav As Boolean
    Public hideFoldersNode As Boolean

    Public site As String


    Private nodetype As node_Type

    Private webID As String
    Private id As String

    Private guid As String
    Private SiteID As String

    Private _listID As String
    Private _treeNode As Windows.Forms.TreeNode

    Private _baseTemplate As String


    Public ReadOnly Property nodePath As String
        Get

            ' Plain server nodes and web nodes return the stored site address as it stands;
            ' library and folder nodes build a path from the server and the relative URL.
            If nodetype = node_Type.other OrElse nodetype = node_Type.web Then
                Return siteAddress
            ElseIf nodetype = node_Type.list OrElse nodetype = node_Type.folder Then
                Return server.Trim("/") & "/" & url
            Else
                ' should never reach here
                Throw New Exception("Unreachable code.")
            End If

        End Get
    End Property

    Public ReadOnly Property serverPath As String
        Get
            Return server
        End Get
    End Property


    Public ReadOnly Property TreeNode As Windows.Forms.TreeNode
        Get
            Return _treeNode
        End Get
    End Property

    Public Sub New(treeNode As Windows.Forms.TreeNode)

        ' Tag is converted to a string implicitly here, before the null test below.
        Dim xmlString As String = treeNode.Tag

        _treeNode = treeNode

        ' With no Tag, no field is set and nodetype keeps its default value, list.
        If Not IsNothing(treeNode.Tag) Then
            If Not xmlString.StartsWith("<") Then
                'its the old style of a server node
                siteAddress = xmlString.Replace(DMFUtilities.DMFStringTerminals.DMFTree_ServerNodeTag, "")
                ' Old-style nodes carry no separate server, so the cleaned address serves as both
                ' the site address and the server.
                server = siteAddress
                nodetype = node_Type.other
            Else

                'it should be a valid treenode, so create an xmldocument and then use xpath etc.
                Dim xmlDoc As New Xml.XmlDocument()
                xmlDoc.LoadXml(xmlString)

                ' The checks run in a fixed order: web wins over doclib, and doclib wins over
                ' folder. Only the first matching element is read, and a document with none of the
                ' three raises an exception.
                If xmlDoc.GetElementsByTagName("web").Count > 0 Then
                    nodetype = node_Type.web
                    processWeb(xmlDoc.GetElementsByTagName("web")(0))

                ElseIf xmlDoc.GetElementsByTagName("doclib").Count > 0 Then
                    nodetype = node_Type.list
                    processDocLibOrFolder(xmlDoc.GetElementsByTagName("doclib")(0))

                ElseIf xmlDoc.GetElementsByTagName("folder").Count > 0 Then
                    nodetype = node_Type.folder
                    processDocLibOrFolder(xmlDoc.GetElementsByTagName("folder")(0))

                Else
                    Throw New Exception("Unreachable code.")
                End If
            End If


        End If


    End Sub

    Public ReadOnly Property IsPictureLibrary() As Boolean
        Get
            ' This is an exact, case-sensitive text match on the basetemplate attribute. Web and
            ' server nodes never set _baseTemplate, so they give False.
            Return _baseTemplate = "PictureLibrary"
        End Get
    End Property

    Private Sub processWeb(xmlElm As Xml.XmlElement)

        ' site falls back to siteaddress when there is no site attribute. Below, id falls back to
        ' webid in the same way.
        If IsNothing(xmlElm.Attributes.GetNamedItem("site")) Then
            site = xmlElm.Attributes.GetNamedItem("siteaddress").Value
        Else
            site = xmlElm.Attributes.GetNamedItem("site").Value
        End If

        ' siteaddress, server, nicesitename, webid and siteid have no fallback, so if any of them
        ' is missing the constructor throws.
        siteAddress = xmlElm.Attributes.Item("siteaddress").InnerText
        server = xmlElm.Attributes.Item("server").InnerText
        niceSiteName = xmlElm.Attributes.Item("nicesitename").InnerText
        webID = xmlElm.Attributes.GetNamedItem("webid").Value

        If IsNothing(xmlElm.Attributes.GetNamedItem("id")) Then
            id = xmlElm.Attributes.GetNamedItem("webid").Value
        Else
            id = xmlElm.Attributes.GetNamedItem("id").Value
        End If

        SiteID = xmlElm.Attributes.GetNamedItem("siteid").Value

    End Sub

    Private Sub processDocLibOrFolder(xmlElm As Xml.XmlElement)

        server = xmlElm.Attributes.Item("server").InnerText
        title = xmlElm.Attributes.Item("title").InnerText
        url = xmlElm.Attributes.Item("URL").InnerText
        webID = xmlElm.Attributes.GetNamedItem("webid").Value
        id = xmlElm.Attributes.GetNamedItem("id").Value
        site = xmlElm.Attributes.GetNamedItem("site").Value
        SiteID = xmlElm.Attributes.GetNamedItem("siteid").Value
        ' Optional flags default to False when absent; values that are present go through CBool,
        ' so they must be text it accepts, such as "True" or "False".
        If xmlElm.HasAttribute("metadatanav") Then
            metadatanav = CBool(xmlElm.Attributes.GetNamedItem("metadatanav").Value)
        Else
            metadatanav = False
        End If
        If xmlElm.HasAttribute("hidefoldersnode") Then
            hideFoldersNode = CBool(xmlElm.Attributes.GetNamedItem("hidefoldersnode").Value)
        Else
            hideFoldersNode = False
        End If

        _baseTemplate = xmlElm.Attributes.GetNamedItem("basetemplate").Value

        ' This test works because the constructor sets nodetype before calling this method.
        ' Folders take their list ID and list name from listid and listtitle; for a library, its
        ' own id and title serve as both.
        If nodetype = node_Type.folder Then

            _listID = xmlElm.Attributes.GetNamedItem("listid").Value
            guid = xmlElm.Attributes.GetNamedItem("guid").Value
            listName = xmlElm.Attributes.GetNamedItem("listtitle").Value
        Else
            _listID = xmlElm.Attributes.GetNamedItem("id").Value
            listName = title
        End If
    End Sub

End Class
