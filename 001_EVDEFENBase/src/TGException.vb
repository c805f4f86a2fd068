Imports System
Imports System.Runtime.Serialization


''' -----------------------------------------------------------------------------
''' Project	 : EVDEFEN.Base
''' Class	 : TGException
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This is the basic EVDEFEN exception
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
<Serializable()> _
Public Class TGException
 Inherits Exception

 ''' -----------------------------------------------------------------------------
 '''<exclude/>
 ''' <summary>
 '''  The public constructor.
 ''' </summary>
 ''' 
 ''' <remarks>
 ''' </remarks>
 ''' -----------------------------------------------------------------------------
 Public Sub New()

 End Sub
 ''' -----------------------------------------------------------------------------
 '''<exclude/>
 ''' <summary>
 ''' The public constructor with a description.
 ''' </summary>
 ''' 
 ''' <param name="description">Exception description.</param>
 ''' <remarks>
 ''' </remarks>
 ''' -----------------------------------------------------------------------------
 Public Sub New(ByVal description As String)
  MyBase.New(description)
 End Sub
 ''' -----------------------------------------------------------------------------
 '''<exclude/>
 ''' <summary>
 ''' The public constructor with a description and inner exception.
 ''' </summary>
 ''' 
 ''' <param name="description">Exception description.</param>
 ''' <param name="innerException">The inner exception.</param>
 ''' <remarks>
 ''' </remarks>
 ''' -----------------------------------------------------------------------------
 Public Sub New(ByVal description As String, ByVal innerException As Exception)
  MyBase.New(description, innerException)
 End Sub
 ''' -----------------------------------------------------------------------------
 '''<exclude/>
 ''' <summary>
 ''' Required constructor for serialization.
 ''' </summary>
 ''' 
 ''' <param name="info">Serialization info.</param>
 ''' <param name="context">The streaming context.</param>
 ''' <remarks>
 ''' </remarks>
 ''' -----------------------------------------------------------------------------
 Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
  MyBase.New(info, context)
 End Sub
 ''' -----------------------------------------------------------------------------
 '''<exclude/>
 ''' <summary>
 ''' Required method for serialization.
 ''' </summary>
 ''' 
 ''' <param name="info">Serialization info.</param>
 ''' <param name="context">The streaming context.</param>
 ''' <remarks>
 ''' </remarks>
 ''' -----------------------------------------------------------------------------
 Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
  MyBase.GetObjectData(info, context)
 End Sub

End Class
