' Provides small helpers for building and reading XmlDocument trees. The writers create an
' attribute or child element through the owning document and attach it to a given node. The
' readers return an attribute or child value as text, giving an empty string when it is absent.
' Both keyword functions return their input unchanged.
Imports System.Xml
Module modEDICommon

  Public Function SubMakeInKeyWord(ByVal strKey As String) As String

    SubMakeInKeyWord = strKey

  End Function

  Public Function SubMakeOutKeyWord(ByVal strKey As String) As String

    SubMakeOutKeyWord = strKey

  End Function

  Public Function WriteXMLAttrAdd(ByRef oXML As XmlDocument, ByRef oNode As XmlNode, ByVal strAttrib As String, ByVal strValue As String) As Boolean

    '创建属性
    Dim oAttr As XmlAttribute

    ' The attribute must be created by the document that owns oNode, or SetNamedItem rejects it.
    ' An existing attribute of the same name is replaced.
    oAttr = oXML.CreateAttribute(strAttrib)

    If Not oAttr Is Nothing Then
      '设置该节点的属性
      oAttr.Value = strValue
      '将节点加入到fatherelement节点下
      '属性和节点不同的是，它是通过XmlNode的Attributes属性加入的,
      '这里oNode必须是Node，不能是XmlElement类型
      oNode.Attributes.SetNamedItem(oAttr)
      WriteXMLAttrAdd = True
    Else
      WriteXMLAttrAdd = False
    End If

  End Function

  Public Function WriteXMLNodeAdd(ByRef oXML As XmlDocument, ByRef oNode As XmlNode, ByVal strNodeName As String, ByVal strValue As String) As XmlElement

    '建立子节点
    Dim oElement As XmlElement

    oElement = oXML.CreateElement(strNodeName)

    If Not oElement Is Nothing Then
      '设置该节点genre的文本
      If strValue <> "" Or strValue <> String.Empty Then
        ' An empty value leaves the element with no text child, so it serializes as an empty tag.
        oElement.InnerText = strValue
      End If
      '将节点加入到fatherelement节点中
      'AppendChild表示添加到它下面的子节点
      'SiblingChild(同胞节点)
      oNode.AppendChild(oElement)
      ' The new element is returned so callers can nest further children under it.
      WriteXMLNodeAdd = oElement
    Else
      WriteXMLNodeAdd = Nothing
    End If

  End Function

  Public Function ReadXMLAttrValue(ByRef oXML As XmlDocument, ByRef oNode As XmlNode, ByVal strAttrib As String) As String

    Dim oAttr As XmlAttribute

    oAttr = oNode.Attributes.GetNamedItem(strAttrib)
    If Not oAttr Is Nothing Then
      ReadXMLAttrValue = oAttr.Value
    Else
      ReadXMLAttrValue = ""
    End If


  End Function

  Public Function ReadXMLNodeValue(ByRef oXML As XmlDocument, ByRef oNode As XmlNode, ByVal strNodeName As String) As String

    Dim oSubNode As XmlNode

    ' strNodeName is evaluated as an XPath expression relative to oNode, so 'Head/Id' reaches a
    ' grandchild. A missing node and an empty one both give an empty string.
    oSubNode = oNode.SelectSingleNode(strNodeName)
    If Not oSubNode Is Nothing Then
      ReadXMLNodeValue = oSubNode.InnerText
    Else
      ReadXMLNodeValue = ""
    End If

  End Function

End Module
