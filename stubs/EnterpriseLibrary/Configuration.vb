' Stand-in for the Enterprise Library configuration block: only the members the daemon harness uses.
' Each named section is one XML file beside the program (<section>.config) that records the
' settings object's type and holds the object as XmlSerializer writes it.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Namespace Microsoft.Practices.EnterpriseLibrary.Configuration

    Public Class ConfigurationChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property SectionName As String

        Public Sub New(ByVal sectionName As String)
            Me.SectionName = sectionName
        End Sub
    End Class

    Public Delegate Sub ConfigurationChangedEventHandler(ByVal sender As Object, ByVal e As ConfigurationChangedEventArgs)

    Public NotInheritable Class ConfigurationManager
        Private Sub New()
        End Sub

        ''' <summary>Raised after a section has been written.</summary>
        Public Shared Event ConfigurationChanged As ConfigurationChangedEventHandler

        Private Shared Function SectionFile(ByVal sectionName As String) As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sectionName & ".config")
        End Function

        ''' <summary>Reads a section back as the object that was written to it.</summary>
        Public Shared Function GetConfiguration(ByVal sectionName As String) As Object
            Dim doc As New XmlDocument()
            doc.Load(SectionFile(sectionName))
            Dim settingsType As Type = Type.GetType(doc.DocumentElement.GetAttribute("type"), True)
            Using reader As New XmlNodeReader(doc.DocumentElement.FirstChild)
                Return New XmlSerializer(settingsType).Deserialize(reader)
            End Using
        End Function

        ''' <summary>Writes an object as a section, replacing what the section held.</summary>
        Public Shared Sub WriteConfiguration(ByVal sectionName As String, ByVal configValue As Object)
            Dim content As New StringWriter()
            Call New XmlSerializer(configValue.GetType()).Serialize(content, configValue)
            Dim inner As New XmlDocument()
            inner.LoadXml(content.ToString())
            Dim doc As New XmlDocument()
            Dim root As XmlElement = doc.CreateElement("section")
            root.SetAttribute("name", sectionName)
            root.SetAttribute("type", configValue.GetType().AssemblyQualifiedName)
            root.AppendChild(doc.ImportNode(inner.DocumentElement, True))
            doc.AppendChild(root)
            doc.Save(SectionFile(sectionName))
            RaiseEvent ConfigurationChanged(Nothing, New ConfigurationChangedEventArgs(sectionName))
        End Sub
    End Class

End Namespace
