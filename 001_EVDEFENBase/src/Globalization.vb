#Region " Imports "


#End Region        'Imports

#Region "Compile Options"

Option Strict On
Option Explicit On

#End Region    ' Compile Options

#Region "Change Log"

#End Region    'Changelog

#Region "Pending"
#End Region

Public NotInheritable Class Globalization
  ''' <summary>
  ''' False turns off user overrides, so number and case rules stay fixed en-US whatever the machine
  ''' or thread culture is.
  ''' </summary>
  Private Shared mMyCultureInfo As New _
   System.Globalization.CultureInfo("en-US", False)

  ''' <summary>
  ''' Private so the class is used only through its shared members.
  ''' </summary>
  Private Sub New()
    'this class does nothing
  End Sub

#Region "Common Globalization Utilities"
  Public Shared ReadOnly Property TGCultureInfo() As _
   System.Globalization.CultureInfo
    Get
      Return mMyCultureInfo
    End Get
  End Property


  Public Shared Function TGStringToSingle(ByVal value As String) As Single
    ' Parses with en-US symbols, so "1.5" gives 1.5 on any machine; text that is not a number
    ' throws FormatException.
    Return Single.Parse(value, TGCultureInfo.NumberFormat)
  End Function

#Region "ToUpper"
  Public Shared Function ToUpper(ByVal value As String) As String
    ' Culture-fixed casing keeps results the same across locales, such as for the Turkish dotted
    ' and dotless i.
    Return value.ToUpper(TGCultureInfo)
  End Function

  Public Shared Function ToUpper(ByVal value As Char) As Char
    Return Char.ToUpper(value, TGCultureInfo)
  End Function
#End Region

#Region "ToLower"
  Public Shared Function ToLower(ByVal value As String) As String
    Return value.ToLower(TGCultureInfo)
  End Function

  Public Shared Function ToLower(ByVal value As Char) As Char
    Return Char.ToLower(value, TGCultureInfo)
  End Function
#End Region

#End Region

End Class
