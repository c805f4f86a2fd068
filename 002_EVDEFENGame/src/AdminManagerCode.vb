Imports System
Imports System.Windows.Forms
Imports EVDEFEN.Base

#Region " AdminManagerInterface "
''' <summary>
''' COM clients bind to these events through IDispatch by the DispId numbers, so changing a DispId
''' breaks late-bound callers even if the method names stay the same.
''' </summary>
<System.Runtime.InteropServices.InterfaceTypeAttribute(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch), _
 System.Runtime.InteropServices.ComVisibleAttribute(True), _
 System.Runtime.InteropServices.Guid("7D809BD7-13D2-4b47-9B74-0236E9F01A7E")> Public Interface TGGameEvents
  <System.Runtime.InteropServices.DispId(1)> Sub DataEvent(ByVal sender As System.Object, ByVal e As EventArgs)
  <System.Runtime.InteropServices.DispId(2)> Sub GameEvent(ByVal sender As System.Object, ByVal e As GameEventArgs)
  <System.Runtime.InteropServices.DispId(3)> Sub AdminEvent(ByVal sender As System.Object, ByVal e As AdminEventArgs)
End Interface
#End Region
#Region " AdminEventType Enumeration "
<System.Runtime.InteropServices.ComVisibleAttribute(True), _
 System.Runtime.InteropServices.GuidAttribute("D5566638-49CD-4664-8DD2-BC49486A8785"), _
 DescriptionAttribute(1, "The types of Admin Messages that the Game Client can recieve")> Public Enum AdminEventType
  ''' <summary>
  ''' Values are numbered implicitly from 0 in declaration order (Connected = 0 through Restore =
  ''' 4), so inserting or reordering members changes the numbers COM callers receive.
  ''' </summary>
  Connected
  Disconnected
  Shutdown
  Minimize
  Restore
End Enum
#End Region
