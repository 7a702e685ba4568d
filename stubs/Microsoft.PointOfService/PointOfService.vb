' Stand-in for Microsoft.PointOfService, the POS for .NET framework, and for the one device it finds
' here: a line display with a magnetic card reader, service object "Ing6XXX". The display prints each
' text as a line on standard output; a card is swiped by typing a line of track 1 data on standard
' input. Only the members that the program calls are here.

Public Enum DeviceCompatibilities
  OposAndCompatibilityLevel1
End Enum

Public Enum DisplayTextMode
  Normal
End Enum

Public Class DataEventArgs
  Inherits System.EventArgs
End Class

Public Class DeviceInfo
  Public ReadOnly Property [Type] As String
  Public ReadOnly Property ServiceObjectName As String = "Ing6XXX"
  Public ReadOnly Property LogicalNames As String()
  Public ReadOnly Property Description As String

  Friend Sub New(ByVal deviceType As String, ByVal description As String)
    Me.Type = deviceType
    Me.LogicalNames = New String() {ServiceObjectName + deviceType}
    Me.Description = description
  End Sub
End Class

Public Class DeviceCollection
  Inherits System.Collections.Generic.List(Of DeviceInfo)
End Class

Public Class PosExplorer

  Public Function GetDevices(ByVal compatibility As DeviceCompatibilities) As DeviceCollection
    Dim devices As New DeviceCollection
    devices.Add(New DeviceInfo("LineDisplay", "Ing6XXX line display"))
    devices.Add(New DeviceInfo("Msr", "Ing6XXX magnetic card reader"))
    Return devices
  End Function

  Public Function CreateInstance(ByVal device As DeviceInfo) As PosCommon
    If device.Type = "Msr" Then Return New Msr(device)
    Return New LineDisplay(device)
  End Function

End Class

''' <summary>
''' A device is held by one instance at a time: Claim throws while another instance holds it, and
''' Release or Close frees it.
''' </summary>
Public MustInherit Class PosCommon

  Private Shared ReadOnly Holders As New System.Collections.Generic.Dictionary(Of String, PosCommon)
  Private ReadOnly csDevice As String

  Public Property DeviceEnabled As Boolean

  Protected Sub New(ByVal device As DeviceInfo)
    csDevice = device.LogicalNames(0)
  End Sub

  Protected ReadOnly Property Claimed As Boolean
    Get
      SyncLock Holders
        Return Holders.ContainsKey(csDevice) AndAlso Holders(csDevice) Is Me
      End SyncLock
    End Get
  End Property

  Public Sub Open()
  End Sub

  Public Sub Claim(ByVal timeout As Integer)
    SyncLock Holders
      If Holders.ContainsKey(csDevice) AndAlso Not Claimed Then
        Throw New System.InvalidOperationException(csDevice + " is claimed by another instance")
      End If
      Holders(csDevice) = Me
    End SyncLock
  End Sub

  Public Sub Release()
    SyncLock Holders
      If Claimed Then Holders.Remove(csDevice)
    End SyncLock
  End Sub

  Public Sub Close()
    DeviceEnabled = False
    Release()
  End Sub

End Class

Public Class LineDisplay
  Inherits PosCommon

  Friend Sub New(ByVal device As DeviceInfo)
    MyBase.New(device)
  End Sub

  Public Sub ClearText()
    ' A printed line can't be taken back: the next DisplayText line is the display's new text.
  End Sub

  Public Sub DisplayText(ByVal text As String, ByVal mode As DisplayTextMode)
    System.Console.WriteLine(text)
  End Sub

End Class

Public Class Msr
  Inherits PosCommon

  Public Event DataEvent(ByVal sender As Object, ByVal e As DataEventArgs)

  ' %B account ^ SURNAME[ SUFFIX]/FIRST[ MIDDLE][.TITLE] ^ YYMM, service code, discretionary data ?
  ' A card without an expiry date or a service code has a ^ in its place.
  Private Shared ReadOnly Track1 As New System.Text.RegularExpressions.Regex( _
    "^%B(\d+)\^([^ /^]+) ?([^/^]*)/([^ .^]*) ?([^.^]*)\.?([^^]*)\^(?:(\d{4})|\^)(?:(\d{3})|\^)[^?]*\?")

  Public ReadOnly Property AccountNumber As String = ""
  Public ReadOnly Property Surname As String = ""
  Public ReadOnly Property Suffix As String = ""
  Public ReadOnly Property FirstName As String = ""
  Public ReadOnly Property MiddleInitial As String = ""
  Public ReadOnly Property Title As String = ""
  Public ReadOnly Property ExpirationDate As String = ""
  Public ReadOnly Property ServiceCode As String = ""

  Friend Sub New(ByVal device As DeviceInfo)
    MyBase.New(device)
  End Sub

  ' The reader that waits for a swipe, the context to raise its DataEvent in, and the input whose
  ' lines are read for it, one thread for each input.
  Private Shared ReadOnly Swipes As New Object
  Private Shared coWaiting As Msr
  Private Shared coContext As System.Threading.SynchronizationContext
  Private Shared coInput As System.IO.TextReader

  ''' <summary>
  ''' Set True on a claimed, enabled reader, it makes this reader the one that waits for a swipe.
  ''' </summary>
  Public WriteOnly Property DataEventEnabled As Boolean
    Set(ByVal value As Boolean)
      If value AndAlso Claimed AndAlso DeviceEnabled Then
        SyncLock Swipes
          coWaiting = Me
          coContext = System.Threading.SynchronizationContext.Current
          If coInput IsNot System.Console.In Then
            coInput = System.Console.In
            Dim reader As New System.Threading.Thread(AddressOf ReadSwipes)
            reader.IsBackground = True
            reader.Start(coInput)
          End If
          System.Threading.Monitor.PulseAll(Swipes)
        End SyncLock
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reads a line whenever a reader waits, and hands a line of track 1 data to the reader that is
  ''' still claimed and enabled by then: it sets the card's fields and raises DataEvent once, in the
  ''' context (the window's) where the reader was enabled. Other lines are skipped. It stops at the
  ''' end of the input, or when readers are enabled on another input.
  ''' </summary>
  Private Shared Sub ReadSwipes(ByVal input As Object)
    Do
      SyncLock Swipes
        Do While coWaiting Is Nothing AndAlso input Is coInput
          System.Threading.Monitor.Wait(Swipes)
        Loop
        If input IsNot coInput Then Return
      End SyncLock
      Dim line As String = CType(input, System.IO.TextReader).ReadLine()
      If line Is Nothing Then Return
      Dim card As System.Text.RegularExpressions.Match = Track1.Match(line.Trim())
      SyncLock Swipes
        If card.Success AndAlso coWaiting IsNot Nothing AndAlso coWaiting.Claimed AndAlso coWaiting.DeviceEnabled Then
          Dim swiped As Msr = coWaiting
          coWaiting = Nothing
          swiped.Read(card, coContext)
        End If
      End SyncLock
    Loop
  End Sub

  Private Sub Read(ByVal card As System.Text.RegularExpressions.Match, ByVal context As System.Threading.SynchronizationContext)
    _AccountNumber = card.Groups(1).Value
    _Surname = card.Groups(2).Value
    _Suffix = card.Groups(3).Value
    _FirstName = card.Groups(4).Value
    _MiddleInitial = card.Groups(5).Value
    _Title = card.Groups(6).Value
    _ExpirationDate = card.Groups(7).Value
    _ServiceCode = card.Groups(8).Value
    context.Post(Sub(state) RaiseEvent DataEvent(Me, New DataEventArgs), Nothing)
  End Sub

End Class
