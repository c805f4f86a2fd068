Imports System.Xml
Imports System.Reflection
Imports System.Text
Imports System.IO
Imports System.Globalization
Imports System.Threading


''' <summary>
''' Only the fields of the object's own runtime type are read and written. Each field is stored as
''' one key/value pair.
''' </summary>
<EVDEFEN.Base.Description(0, "You can use inheritance to load and save user-specific information by defining a class that inherits from the Preferences type. The Load() method reads an XML file stored in a folder under 'C:\Documents and Settings\username' and assigns all values to the class's fields.")> Public Class LocalSettingsData

   ''' <summary>
   ''' Load all values from an XML file stored under "C:/Documents and Settings/user_login/Local Settings/Application Data"
   ''' </summary>
   Public Sub Load()
      ' Values are parsed with the current culture, the one Save formats them with through
      ' ToString.
      Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
      'Exit if the file does not exist
      If (Not File.Exists(GetFileName)) Then Exit Sub
      'Load the XML document
      Dim doc As New XmlDocument()
      ' This stops the document from fetching external DTDs or entities while it loads.
      doc.XmlResolver = Nothing
      doc.Load(GetFileName())
      'Loop over all public and private instance members
      Dim bf As BindingFlags = BindingFlags.NonPublic Or _
                               BindingFlags.Public Or _
                               BindingFlags.Instance
      For Each field As FieldInfo In [GetType]().GetFields(bf)
         ' Fields with no matching key are left unchanged. When a key appears more than once, the
         ' first match wins.
         Dim nd As XmlNode = doc.SelectSingleNode(("//configuration/appSettings/add[" + ("@key='" + (field.Name + "']"))))
         If (Not nd Is Nothing) Then
            ' An "add" element without a "value" attribute throws a NullReferenceException here.
            ' Text that cannot convert to the field type throws from ChangeType.
            Dim o As Object = Convert.ChangeType(nd.Attributes("value").Value, field.FieldType, culture)
            field.SetValue(Me, o)
         End If
      Next
   End Sub

   ''' <summary>
   ''' Save all values under "C:/Documents and Settings/user_login/Local Settings/Application Data"
   ''' </summary>
   Public Sub Save()
      'Create a new XmlTextWriter
      Dim doc As New XmlTextWriter(GetFileName, Encoding.Unicode)
      doc.WriteStartDocument()
      doc.WriteStartElement("configuration")
      doc.WriteStartElement("appSettings")
      'Loop over all public and private instance members
      Dim bf As BindingFlags = BindingFlags.NonPublic Or _
          BindingFlags.Public Or _
          BindingFlags.Instance
      For Each field As FieldInfo In [GetType]().GetFields(bf)
         doc.WriteStartElement("add")
         doc.WriteAttributeString("key", field.Name)
         ' Every field must be non-null here, since ToString is called on the value.
         doc.WriteAttributeString("value", field.GetValue(Me).ToString())
         doc.WriteEndElement()
      Next
      'Write the final closing tags
      doc.WriteEndElement()
      ' The two WriteEndElement calls close appSettings and then configuration. Close flushes the
      ' writer to disk.
      doc.WriteEndElement()
      doc.Close()
   End Sub

   ''' <summary>
   ''' Returns the name of the XML file in the "C:/Documents and Settings/user_login/Local Settings/Application Data" folder.
   ''' </summary>   
   Private Shared Function GetFileName() As String
      ' Only the file name of the config is kept. For example, a config named "Node.exe.config"
      ' maps to "Node.exe.config" directly inside the local application data folder.
      Dim s As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
      Dim specialFolderPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
      Return Path.Combine(specialFolderPath, Path.GetFileName(s))
   End Function
End Class
