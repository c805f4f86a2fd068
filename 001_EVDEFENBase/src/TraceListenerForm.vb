Imports System.Windows.Forms

''' <summary>
''' When the first TraceOutput comes into the Listener, create an instance 
''' of the form. Display it, and show the output. All output will be stored in the 
''' display for the duration of the form.
''' To hide a category use HideMessageCategory("Category")
''' </summary>
Public Class TraceListenerForm
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
End Class ' End TraceListenerForm Class
