' Stand-in for the outside library EvlevikRetail.Common: settings files, pictures. Written from the
' callers in this repository; called members only.

Imports System.Drawing.Imaging
Imports System.IO

Namespace Global.EvlevikRetail.Common.Xml

    ''' <summary>
    ''' The &lt;add key=".." value=".."/&gt; entries of one XML settings file, section by section.
    ''' Update works in APPSETTINGS_ELEMENT, Add in SectionElement; Save writes the file.
    ''' </summary>
    Public Class AppSettings
        Public APPSETTINGS_ELEMENT As String
        Public SectionElement As String
        Private ReadOnly fileName As String
        Private ReadOnly document As New XmlDocument With {.PreserveWhitespace = True}

        Public Sub New(ByVal fileName As String, ByVal load As Boolean, ByVal rootPrefix As String, ByVal section As String)
            Me.fileName = fileName
            APPSETTINGS_ELEMENT = "configuration//" & section
            SectionElement = APPSETTINGS_ELEMENT
            document.XmlResolver = Nothing
            If load AndAlso System.IO.File.Exists(fileName) Then document.Load(fileName) Else document.LoadXml("<configuration/>")
        End Sub

        Private Function Entry(ByVal section As String, ByVal key As String) As XmlElement
            For Each node As XmlNode In document.SelectNodes(section & "/add")
                If node.Attributes("key") IsNot Nothing AndAlso node.Attributes("key").Value = key Then Return CType(node, XmlElement)
            Next
            Return Nothing
        End Function

        ''' <summary>Sets the value of key; throws when the section has no such key.</summary>
        Public Sub Update(ByVal key As String, ByVal value As String)
            Dim add As XmlElement = Entry(APPSETTINGS_ELEMENT, key)
            If add Is Nothing Then Throw New ArgumentException("The key " & key & " is not in " & APPSETTINGS_ELEMENT & " of " & fileName)
            add.SetAttribute("value", value)
        End Sub

        ''' <summary>Adds the key to SectionElement, making the section when it is missing.</summary>
        Public Sub Add(ByVal key As String, ByVal value As String, ByVal description As String, ByVal type As String)
            Dim section As XmlNode = document.SelectSingleNode(SectionElement)
            If section Is Nothing Then
                Dim name As String = SectionElement.Substring(SectionElement.LastIndexOf("/"c) + 1)
                section = document.DocumentElement.AppendChild(document.CreateElement(name))
            End If
            Dim add As XmlElement = document.CreateElement("add")
            add.SetAttribute("key", key)
            add.SetAttribute("value", value)
            If description <> "" Then add.SetAttribute("description", description)
            If type <> "" Then add.SetAttribute("type", type)
            section.AppendChild(document.CreateWhitespace("  "))
            section.AppendChild(add)
            section.AppendChild(document.CreateWhitespace(Environment.NewLine & "  "))
        End Sub

        Public Sub Save()
            document.Save(fileName)
        End Sub
    End Class

End Namespace

Namespace Global.EvlevikRetail.Common.Draw

    ''' <summary>A picture read from resources; Save writes it in the format asked for.</summary>
    Public Class PictureResource
        Private ReadOnly bytes As Byte()

        Public Sub New(ByVal bytes As Byte())
            Me.bytes = bytes
        End Sub

        Public Sub Save(ByVal path As String, ByVal format As ImageFormat)
            Using source As New MemoryStream(bytes), picture As Image = Image.FromStream(source), target As New MemoryStream
                picture.Save(target, format)
                System.IO.File.WriteAllBytes(path, target.ToArray)
            End Using
        End Sub
    End Class

    ''' <summary>A picture loaded from a file.</summary>
    Public Class LoadedImage
        Public ReadOnly Property Image As Image

        Public Sub New(ByVal picture As Image)
            Image = picture
        End Sub
    End Class

    Public Class Images
        Public Shared Function LoadImageFile(ByVal path As String) As LoadedImage
            Using stream As New MemoryStream(System.IO.File.ReadAllBytes(path))
                Return New LoadedImage(New Bitmap(Image.FromStream(stream)))
            End Using
        End Function

        ''' <summary>Width divided by height of the picture.</summary>
        Public Shared Function CalculateAspectRatioAndSetDimensions(ByVal picture As LoadedImage) As Double
            Return picture.Image.Width / picture.Image.Height
        End Function

        ''' <summary>Saves the picture in the format named (JPEG at the quality given), resized to width x height when resize is set.</summary>
        Public Shared Sub ImageSaveAs(ByVal picture As LoadedImage, ByVal path As String, ByVal format As String, ByVal quality As String,
                                      ByVal resize As Boolean, ByVal width As String, ByVal height As String)
            Dim output As Image = picture.Image
            If resize Then output = New Bitmap(picture.Image, CInt(width), CInt(height))
            Dim imageFormat As ImageFormat = CType(GetType(ImageFormat).GetProperty(format).GetValue(Nothing), ImageFormat)
            Using target As New MemoryStream
                Dim codec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().FirstOrDefault(Function(c) c.FormatID = imageFormat.Guid)
                If codec IsNot Nothing AndAlso imageFormat.Equals(ImageFormat.Jpeg) Then
                    Dim parameters As New EncoderParameters(1)
                    parameters.Param(0) = New EncoderParameter(Encoder.Quality, CLng(quality))
                    output.Save(target, codec, parameters)
                Else
                    output.Save(target, imageFormat)
                End If
                System.IO.File.WriteAllBytes(path, target.ToArray)
            End Using
        End Sub
    End Class

End Namespace
