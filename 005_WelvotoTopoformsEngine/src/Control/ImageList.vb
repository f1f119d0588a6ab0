' Builds a WinForms image list from the child elements of a configuration element and gives
' name-to-index lookup over it. Names sit in a StringCollection kept in step with the ImageList,
' so a name's position is also its image index. Images read from disk are tracked separately so
' that Destroy can dispose them. Images passed to AddImage are not tracked.
Option Explicit On
Option Strict On
Imports System.Xml
Imports System.Collections.Specialized

Imports Welvoto.Topoforms.Engine.API

Namespace Control
	<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.ImageList))> Public Class ImageList
		Implements IImageList

		Protected m_pParent As IObject
		Protected m_pXmlElement As XmlElement
		Protected m_pAttributes As New Hashtable
		''' <summary>
		''' Position N holds the name of image N in m_pImages; every add goes to both, which keeps
		''' the two aligned.
		''' </summary>
		Protected m_pImageNames As StringCollection
		Protected m_pImages As Windows.Forms.ImageList
		Private m_pLoadedImages As New System.Collections.Generic.List(Of System.Drawing.Image)

		Public ReadOnly Property Identifier() As String Implements IObject.Identifier
			Get
				If m_pAttributes.Contains("identifier") Then
					Return CStr(m_pAttributes("identifier"))
				ElseIf m_pAttributes.Contains("name") Then
					Return CStr(m_pAttributes("name"))
				Else
					Return m_pXmlElement.Name
				End If
			End Get
		End Property

		Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
			Get
				Try
					If m_pAttributes.Contains(Name) Then
						Return m_pAttributes(Name)
					Else
						Return [default]
					End If
				Catch
					Return [default]
				End Try
			End Get
		End Property

		Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
			m_pParent = Parent
			m_pXmlElement = XMLElement

			' La collection XML est invalide.
			If XMLElement Is Nothing Then Exit Sub

			m_pImageNames = New StringCollection
			m_pImages = New Windows.Forms.ImageList

			Dim sPath As String, pXMLElement As XmlElement
			For Each oNode As XmlNode In XMLElement.ChildNodes
				If oNode.NodeType <> XmlNodeType.Element Then Continue For

				pXMLElement = CType(oNode, XmlElement)

				' Déterminer le chemin d'accès au fichier.
				sPath = pXMLElement.GetAttribute("file_name")

				' Corriger le chemin d'accès relatifs.
				If sPath.StartsWith(".") Then
					Dim _uri As New Uri(pXMLElement.BaseURI)
					sPath = Assembly.GetPath(_uri.LocalPath, pXMLElement.GetAttribute("file_name"))
				End If

				' Vérifier que le fichier existe.
				If IO.File.Exists(sPath) Then
					' The lookup name is the element's tag name, not the file name. A missing file
					' is skipped with only a warning, so later images shift down: of three
					' elements with the second missing, the third gets index 1.
					m_pImageNames.Add(pXMLElement.Name)
					' Image.FromFile keeps the file locked until the image is disposed in Destroy.
					Dim pImage As Drawing.Image = Drawing.Image.FromFile(sPath)
					m_pLoadedImages.Add(pImage)
					m_pImages.Images.Add(pImage)
				Else
					App.Trace("Le chemin d'accès '" & sPath & "' à l'image '" & pXMLElement.Name & "' n'est pas valide", App.logSeverity.Warning)
				End If
			Next
		End Sub

		Public Sub Destroy() Implements IObject.Destroy
			If m_pImages IsNot Nothing Then m_pImages.Dispose()
			For Each pImage As Drawing.Image In m_pLoadedImages
				pImage.Dispose()
			Next
			m_pLoadedImages.Clear()
		End Sub

		Public ReadOnly Property ImageList() As System.Windows.Forms.ImageList Implements IImageList.ImageList
			Get
				Return m_pImages
			End Get
		End Property

		''' <summary>
		''' StringCollection.IndexOf is case-sensitive and returns the first match, so a duplicated
		''' tag name can only reach its first image.
		''' </summary>
		Public ReadOnly Property ImageIndex(ByVal imageName As String) As Int32 Implements IImageList.ImageIndex
			Get
				Try
					Return m_pImageNames.IndexOf(imageName)
				Catch
					Return -1
				End Try
			End Get
		End Property

		''' <summary>
		''' An out-of-range index throws inside Item and comes back as an empty string.
		''' </summary>
		Public ReadOnly Property ImageName(ByVal imageIndex As Int32) As String Implements IImageList.ImageName
			Get
				Try
					Return m_pImageNames.Item(imageIndex)
				Catch
					Return String.Empty
				End Try
			End Get
		End Property

		''' <summary>
		''' ToBitmap produces a new bitmap that is neither tracked nor disposed by Destroy.
		''' </summary>
		Public Function AddImage(ByVal name As String, ByVal icon As System.Drawing.Icon) As Int32 Implements IImageList.AddImage
			If icon Is Nothing Then Return -1
			Return Me.AddImage(name, icon.ToBitmap)
		End Function

		''' <summary>
		''' A known name replaces the image at its existing index; a new name is appended, and
		''' StringCollection.Add returns its index. Any failure gives -1.
		''' </summary>
		Public Function AddImage(ByVal name As String, ByVal image As System.Drawing.Image) As Int32 Implements IImageList.AddImage
			If image Is Nothing Then Return -1

			Try
				Dim Index As Int32 = Me.ImageIndex(name)
				If Index = -1 Then
					Index = Me.m_pImageNames.Add(name)
					Me.m_pImages.Images.Add(image)
				Else
					Me.m_pImages.Images(Index) = image
				End If

				Return Index
			Catch ex As Exception
				Return -1
			End Try
		End Function

	End Class
End Namespace
