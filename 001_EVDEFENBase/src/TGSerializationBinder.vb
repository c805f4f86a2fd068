Imports System.Runtime.Serialization

''' <summary>
''' Limits what a BinaryFormatter builds from messages, queue data, data blocks and prefs files to
''' plain data: primitives, strings, Guid, Decimal, DateTime, TimeSpan, Hashtable, ArrayList, enums
''' and arrays of these, and the types of this program's own unsigned assemblies (ServerInfo,
''' GameGroup, GamePerson, a game's own classes). Any other type, a framework class that is not
''' plain data, is refused with a SerializationException before it is built.
''' </summary>
Public NotInheritable Class TGSerializationBinder
    Inherits SerializationBinder

    Private Shared ReadOnly PlainTypes() As Type = {GetType(Object), GetType(String), GetType(Decimal), GetType(DateTime), GetType(TimeSpan), GetType(Guid), GetType(Hashtable), GetType(ArrayList)}

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        Dim found As Type = Type.GetType(typeName & ", " & assemblyName)
        Dim element As Type = found
        While element IsNot Nothing AndAlso element.IsArray
            element = element.GetElementType()
        End While
        If element IsNot Nothing Then
            If element.IsPrimitive OrElse element.IsEnum OrElse Array.IndexOf(PlainTypes, element) >= 0 Then Return found
            Dim token() As Byte = element.Assembly.GetName().GetPublicKeyToken()
            If token Is Nothing OrElse token.Length = 0 Then Return found
        End If
        Throw New SerializationException("TGSerializationBinder.vb: BindToType: the type '" & typeName & "' is not allowed in this data.")
    End Function
End Class
