Imports System


''' <exclude/>
<AttributeUsage(System.AttributeTargets.All And Not System.AttributeTargets.GenericParameter, AllowMultiple:=False, Inherited:=False)> _
Public NotInheritable Class DescriptionAttribute
	Inherits Attribute

	Private mValue As String

	''' <summary>
	''' Stored as a plain Integer, so a level outside DescriptionTarget is accepted without a check.
	''' </summary>
	Private mLevel As Integer

	''' <summary>
	''' Level takes the DescriptionTarget numbers, so 0 marks a class description and 1 a method
	''' description; HashCodeClass applies level 0 to itself.
	''' </summary>
	Public Sub New(ByVal level As Integer, ByVal value As String)
		MyBase.New()
		mLevel = level
		mValue = value
	End Sub

	Public ReadOnly Property Level() As Integer
		Get
			Return mLevel
		End Get
	End Property

	Public ReadOnly Property Value() As String
		Get
			Return mValue
		End Get
	End Property
End Class

''' <exclude/>
<AttributeUsage(System.AttributeTargets.All And Not System.AttributeTargets.GenericParameter, AllowMultiple:=False, Inherited:=False)> _
Public NotInheritable Class RemarksAttribute
	Inherits Attribute

	Private mValue As String

	''' <summary>
	''' AllowMultiple is False, so a target carries at most one remarks text, and Inherited is
	''' False, so derived types do not see it.
	''' </summary>
	Public Sub New(ByVal value As String)
		MyBase.New()
		mValue = value
	End Sub

	Public ReadOnly Property Value() As String
		Get
			Return mValue
		End Get
	End Property
End Class

''' <exclude/>
<AttributeUsage(System.AttributeTargets.All And Not System.AttributeTargets.GenericParameter, AllowMultiple:=False, Inherited:=False)> _
Public NotInheritable Class ExampleAttribute
	Inherits Attribute

	Private mValue As String

	''' <summary>
	''' Same one-string shape as RemarksAttribute; an element can carry one example, read back
	''' unchanged through Value.
	''' </summary>
	Public Sub New(ByVal value As String)
		MyBase.New()
		mValue = value
	End Sub

	Public ReadOnly Property Value() As String
		Get
			Return mValue
		End Get
	End Property
End Class

''' <exclude/>
<AttributeUsage(System.AttributeTargets.Method, AllowMultiple:=False, Inherited:=False)> _
Public NotInheritable Class ReturnValueAttribute
	Inherits Attribute

	Private mValue As String

	''' <summary>
	''' Unlike the other three attributes, this one may only be placed on methods, as its
	''' AttributeUsage restricts it.
	''' </summary>
	Public Sub New(ByVal value As String)
		MyBase.New()
		mValue = value
	End Sub

	Public ReadOnly Property Value() As String
		Get
			Return mValue
		End Get
	End Property
End Class

''' <exclude/>
''' <summary>
'''  What a DescriptionAttribute describes, passed as its level.
''' </summary>
Public Enum DescriptionTarget
	''' <summary>
	''' Declared first, so it has the value 0; MethodTarget is 1.
	''' </summary>
	ClassTarget
	MethodTarget
End Enum
