' Builds the XML key filter for a navigation tree node by merging the node's Text, under its
' FieldID, into an existing filter string or into a new one. The filter has the shape
' filters/filter[@fieldid]/values/value, and each value carries a fromnav attribute. Values marked
' TRUE come from tree navigation and are cleared on every call, so only the current node's
' selection stays; values marked FALSE survive. Nodes whose runtime type full name matches either
' of the two excluded names add no value.
Imports System.Windows.Forms
Public MustInherit Class DMFMDTreeNode
    Inherits TreeNode

    Private _FieldID As String
    ''' <summary>
    ''' The FieldID is written into the fieldid attribute and spliced into the XPath lookups. It
    ''' must equal an existing fieldid exactly for the node's value to merge into that filter rather
    ''' than start a new one.
    ''' </summary>
    Public Property FieldID() As String
        Get
            Return _FieldID
        End Get
        Set(ByVal value As String)
            _FieldID = value
        End Set
    End Property


    ''' <summary>
    ''' Each call builds and returns a new document. Example: the input &lt;filters&gt;&lt;filter
    ''' fieldid="F1"&gt;&lt;values&gt;&lt;value fromnav="FALSE"&gt;A&lt;/value&gt;&lt;value
    ''' fromnav="TRUE"&gt;B&lt;/value&gt;&lt;/values&gt;&lt;/filter&gt;&lt;/filters&gt; with FieldID
    ''' "F1" and Text "X" loses B, then gains one &lt;value fromnav="TRUE"&gt;X&lt;/value&gt; after
    ''' A.
    ''' </summary>
    Public Function getKeyFilter(ByVal currentKeyFilter As String) As System.Xml.XmlDocument
        Dim xd As New System.Xml.XmlDocument
        Dim xmlRoot As System.Xml.XmlElement
        xmlRoot = xd.CreateElement("filters")

        Dim xmlElement As System.Xml.XmlElement
        Dim xmlValuesElement As System.Xml.XmlElement
        Dim xmlValueElement As System.Xml.XmlElement
        Dim xmlAttribute As System.Xml.XmlAttribute
        xmlElement = xd.CreateElement("filter")


        'first remove all nodes where fromnav= true

        If currentKeyFilter <> "" Then
            xd.LoadXml(currentKeyFilter)

            Dim xmlNode As System.Xml.XmlNode
            ' The XPath match on 'TRUE' is case-sensitive, so only exact uppercase navigation
            ' values are stripped here; lowercase ones reach the loop below.
            For Each xmlNode In xd.SelectNodes("//value[@fromnav='TRUE']")
                xmlNode.ParentNode.RemoveChild(xmlNode)
            Next

            ' For the two excluded type names the result is the loaded filter with its navigation
            ' values removed and nothing added.
            If Me.GetType().FullName <> "LorneLor.DMFTermNode" AndAlso Me.GetType().FullName <> "LorneLor.DMFContentTypeNode" Then

                xmlRoot = CType(xd.SelectSingleNode("filters"), Xml.XmlElement)
                'if not nothing - then this meta data column is in the tree - we simply add the value to the list
                If Not IsNothing(xd.SelectSingleNode("//filter[@fieldid='" & FieldID.ToString & "']")) Then

                    xd.SelectSingleNode("//filter[@fieldid='" & FieldID.ToString & "']")

                    xmlValuesElement = CType(xd.SelectSingleNode("//filter[@fieldid='" & FieldID.ToString & "']/values"), System.Xml.XmlElement)

                    If xd.SelectNodes("//filter[@fieldid='" & FieldID.ToString & "']/values/value").Count > 0 Then
                        Dim li As Xml.XmlNode
                        Dim navAdded As Boolean = False


                        For Each li In xd.SelectNodes("//filter[@fieldid='" & FieldID.ToString & "']/values/value")

                            ' Value elements without a fromnav attribute are left untouched.
                            Dim lab = li.Attributes.GetNamedItem("fromnav")

                            ' A value marked fromnav FALSE is kept, and this node's text is
                            ' appended once as a navigation value.
                            If Not IsNothing(lab) Then
                                If lab.Value.ToUpper = "FALSE" Then
                                    xmlValueElement = xd.CreateElement("value")
                                    xmlValueElement.InnerText = Me.Text
                                    xmlAttribute = xd.CreateAttribute("fromnav")
                                    xmlAttribute.Value = "TRUE"
                                    xmlValueElement.Attributes.Append(xmlAttribute)

                                    If Not navAdded Then xmlValuesElement.AppendChild(xmlValueElement)
                                    navAdded = True

                                Else
                                    ' Any other fromnav value, such as a lowercase "true" that
                                    ' escaped the removal above, keeps its element and has its
                                    ' text overwritten with the node's Text.
                                    li.InnerText = Me.Text
                                End If
                            End If
                        Next

                    Else
                        ' The filter exists but has no values left, for instance when all of them
                        ' were navigation values just removed, so the node's value becomes its
                        ' only entry.
                        xmlValueElement = xd.CreateElement("value")
                        xmlValueElement.InnerText = Me.Text
                        xmlAttribute = xd.CreateAttribute("fromnav")
                        xmlAttribute.Value = "TRUE"
                        xmlValueElement.Attributes.Append(xmlAttribute)

                        xmlValuesElement.AppendChild(xmlValueElement)
                    End If

                Else
                    'if nothing - then this column is not in the tree, we create a new record and then add the value to the list
                    xmlElement = xd.CreateElement("filter")
                    xmlAttribute = xd.CreateAttribute("fieldid")
                    xmlAttribute.Value = FieldID.ToString
                    xmlElement.Attributes.Append(xmlAttribute)
                    xmlValuesElement = xd.CreateElement("values")
                    xmlValueElement = xd.CreateElement("value")
                    xmlValueElement.InnerText = Me.Text
                    xmlAttribute = xd.CreateAttribute("fromnav")
                    xmlAttribute.Value = "TRUE"
                    xmlValueElement.Attributes.Append(xmlAttribute)

                    xmlElement.AppendChild(xmlValuesElement)
                    xmlValuesElement.AppendChild(xmlValueElement)
                    ' The new filter goes under the loaded root, after any filters already
                    ' present.
                    xmlRoot.AppendChild(xmlElement)
                End If
            End If
        Else
            'the key filter is currently empty
            If Me.GetType().FullName <> "LorneLor.DMFTermNode" AndAlso Me.GetType().FullName <> "LorneLor.DMFContentTypeNode" Then
                ' For the excluded types this branch is skipped, so an empty document with no root
                ' element is returned. Otherwise the root is appended to the document before the
                ' filter is added to it.
                xmlRoot = xd.CreateElement("filters")
                xmlElement = xd.CreateElement("filter")
                xmlAttribute = xd.CreateAttribute("fieldid")
                xmlAttribute.Value = FieldID.ToString
                xmlElement.Attributes.Append(xmlAttribute)
                xmlValuesElement = xd.CreateElement("values")
                xmlValueElement = xd.CreateElement("value")
                xmlValueElement.InnerText = Me.Text
                xmlAttribute = xd.CreateAttribute("fromnav")
                xmlAttribute.Value = "TRUE"
                xmlValueElement.Attributes.Append(xmlAttribute)

                xmlElement.AppendChild(xmlValuesElement)
                xmlValuesElement.AppendChild(xmlValueElement)
                xd.AppendChild(xmlRoot)
                xmlRoot.AppendChild(xmlElement)

            End If
        End If


        Return xd
    End Function


End Class
