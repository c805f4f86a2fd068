Imports System
Imports System.Runtime.InteropServices
Imports EVDEFEN.Base

#Region " TGGameSendError Enumeration "
''' <summary>
''' Members are numbered from 0 in order, so NoError is 0 and every failure is non-zero. COM callers
''' see these numbers, so the order is part of the contract.
''' </summary>
<ComVisible(True)> _
 <Guid("97567966-C6ED-4249-BAA0-3BBDDCA3BB0E")> _
 <Description(1, "Error types that may occur when a Message is sent. Use TGGameSendErr() to check for errors.")> _
  Public Enum TGGameSendError
  NoError
  NotConnected
  ExceptionSerializingData
  NoAvailableSender
  SendFail_NotCorrectlyInitialized
  SendFail_ConnectToAnExistingOwnerMutexFailed
  SendFail_Disposing
  SendFail_Disposed
  SendFail_InsufficientFreeMemoryForOperation
  SendFail_InsufficientUsedMemoryForOperation
  SendFail_CannotCreateSenderBecauseTargetListenerIsDead
End Enum
#End Region
#Region " TGGameGetError Enumeration "
''' <summary>
''' Same numbering rule as TGGameSendError: NoError is 0, and appending is the only change that
''' keeps the existing values.
''' </summary>
<ComVisible(True)> _
 <Guid("FAB7367B-EDA2-4447-B8C6-6869B23776FC")> _
 <Description(1, "Error types that may occur when a Message is recieved. Use TGGameGetErr() to check for errors.")> _
  Public Enum TGGameGetError
  NoError
  MissingSubtypeInGameMsg
  MissingPlayerNumberInAdminConnectedMsg
  MissingPlayerDataInAdminConnectedMsg
  MissingDataInGameMsg
  ExceptionDeserializingDataInGameMsg
End Enum
#End Region
