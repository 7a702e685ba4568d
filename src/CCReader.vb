' Wraps a magnetic stripe reader and a line display reached through POS for .NET, and keeps the
' fields of the last card swiped. Callers run IsDevicePresent first; it checks the install
' registry key and finds both devices. StartSwipe then prompts on the display and claims the
' reader. When the reader delivers data, DataObtained copies the card fields, releases the reader,
' thanks the user and raises CreditCardScanned.
Option Strict On
Option Explicit On 

Imports System
Imports System.Data
Imports Microsoft.PointOfService

Public Class CCReader

  ''' <summary>
  ''' Raised only from DataObtained, after the fields are stored and the reader is released; the
  ''' argument is always True.
  ''' </summary>
  Public Event CreditCardScanned(ByVal cbValue As Boolean)

  ''' <summary>
  ''' Card fields from the most recent swipe; they keep these empty defaults until DataObtained runs
  ''' and are overwritten on each swipe.
  ''' </summary>
  Private csAccount As String = ""
  Private csExpirationDate As String = ""
  Private csTitle As String = ""
  Private csFirstName As String = ""
  Private csLastName As String = ""
  Private csMiddleInitial As String = ""
  Private ciServiceCode As Integer = 0
  Private csSuffix As String = ""

  'i3070
  Dim coPosCommon As PosCommon
  ''' <summary>
  ''' Set by IsDevicePresent and used by StartSwipe to create the device objects, so StartSwipe
  ''' returns False until a successful presence check.
  ''' </summary>
  Dim coPosExplorer As PosExplorer
  Dim ccDevices As DeviceCollection
  Dim coDeviceLD As DeviceInfo
  Dim coDeviceMSR As DeviceInfo
  Friend WithEvents coMsr As Msr
  Friend WithEvents coLD As LineDisplay

  ''' <summary>
  ''' Takes the first non-empty value among the joined logical names, the service object name and
  ''' the description.
  ''' </summary>
  Private Function GetDeviceDisplayName(ByVal device As DeviceInfo) As String
    Dim name As String = CombineNames(device.LogicalNames)
    If name.Length = 0 Then
      name = device.ServiceObjectName
      If name.Length = 0 Then
        name = device.Description
      End If
    End If

    Return name
  End Function

  ''' <summary>
  ''' Joins with semicolons and no trailing separator, so {"MSR1","MSR2"} gives "MSR1;MSR2" and an
  ''' empty array gives an empty string.
  ''' </summary>
  Private Shared Function CombineNames(ByVal names() As String) As String
    Dim Name As String
    Dim combined As String = ""
    For Each Name In names
      If combined.Length > 0 Then
        combined += ";"
      End If
      combined += Name
    Next
    Return combined
  End Function

  Private Function GetRegistryValue() As Boolean
    Dim oKey As Microsoft.Win32.RegistryKey
    Dim oRegVal As String = ""

    Try
      ' If the key is absent, OpenSubKey returns Nothing and the next line throws. The empty catch
      ' then leaves oRegVal empty, so the result is False.
      oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\POSfor.NET\Setup", _
                                    False)
      oRegVal = CType(oKey.GetValue("InstallPath", ""), String)
      oKey.Close()

    Catch ex As Exception

    End Try

    If oRegVal.Length > 0 Then
      GetRegistryValue = True
    Else
      GetRegistryValue = False
    End If
  End Function


  ''' <summary>
  ''' Each byte becomes the character with the same code, so bytes 65 and 66 give "AB".
  ''' </summary>
  Private Function GetString(ByVal b() As Byte) As String
    If b Is Nothing Then Return ""

    Dim s As New System.Text.StringBuilder(b.Length)
    Dim i As Integer
    For i = 0 To b.Length - 1
      s.Append(ChrW(b(i)))
    Next i
    Return s.ToString()

  End Function

#Region "i3070"

  ''' <summary>
  ''' Returns False, the function's default, when the registry check fails, when either device is
  ''' missing or when enumeration throws.
  ''' </summary>
  Public Function IsDevicePresent() As Boolean
    Dim device As DeviceInfo

    'Check if POS/DOTNET is installed
    If Me.GetRegistryValue = True Then

      Try
        'Get instance of PosExplorer
        coPosExplorer = New PosExplorer
        'Get an Instance of the Device Collection
        ccDevices = coPosExplorer.GetDevices( _
                                    DeviceCompatibilities.OposAndCompatibilityLevel1)

        'Check for the right Devices
        For Each device In ccDevices
          ' When several devices match, the last one in the collection wins.
          If (device.Type = "LineDisplay" And device.ServiceObjectName = "Ing6XXX") Then
            coDeviceLD = device
          End If

          If (device.Type = "Msr" And device.ServiceObjectName = "Ing6XXX") Then
            coDeviceMSR = device
          End If
        Next

        'If both devices present then set IsDevicePresent = true
        If coDeviceLD IsNot Nothing And coDeviceMSR IsNot Nothing Then
          IsDevicePresent = True
        Else
          IsDevicePresent = False
        End If

      Catch ex As System.Exception
        IsDevicePresent = False
      End Try

    Else
    End If
  End Function

  Public Function ShowLDMessage(ByVal DisplayText As String) As Boolean
    Try
      coLD.Open()
      ' Opens, claims with a 30 ms timeout and closes the display for every message, so the
      ' display is not held between messages.
      coLD.Claim(30)
      coLD.DeviceEnabled = True
      coLD.ClearText()
      coLD.DisplayText(DisplayText, DisplayTextMode.Normal)
      coLD.DeviceEnabled = False
      coLD.Release()
      coLD.Close()
      ShowLDMessage = True
    Catch ex As System.Exception
      ' Close is attempted so a failed claim or write does not leave the display open; errors from
      ' Close itself are ignored.
      Try
        coLD.Close()
      Catch
      End Try
      ShowLDMessage = False
    End Try
  End Function

  ''' <summary>
  ''' The result of the prompt is ignored, so the return value reflects only the reader setup. The
  ''' reader stays claimed and enabled until DataObtained or the next StartSwipe closes it.
  ''' </summary>
  Public Function StartSwipe() As Boolean
    Try
      'Get an instance of the Line Display Object
      coPosCommon = coPosExplorer.CreateInstance(coDeviceLD)
      ' coPosCommon is reassigned to the reader below, and DataObtained reads the card through it,
      ' so the reader must be created last.
      coLD = CType(coPosCommon, LineDisplay)
      'Display Message on the Line Display
      ShowLDMessage("Scan Card: ")
      'Get an instance of the MSR Object, closing the one a previous Start left waiting
      If coMsr IsNot Nothing Then coMsr.Close()
      coPosCommon = coPosExplorer.CreateInstance(coDeviceMSR)
      coMsr = CType(coPosCommon, Msr)
      coMsr.Open()
      coMsr.Claim(30)
      coMsr.DeviceEnabled = True
      coMsr.DataEventEnabled = True
      StartSwipe = True
    Catch ex As System.Exception
      StartSwipe = False
    End Try
  End Function

  Public Sub DataObtained(ByVal source As Object, ByVal d As DataEventArgs) Handles coMsr.DataEvent
    ' After StartSwipe, coPosCommon holds the same reader as coMsr, so the card properties are
    ' read before the device is closed.
    Dim MSR As Msr = CType(coPosCommon, Msr)

    ' get the values of the variables directly from the MSR interface
    csAccount = MSR.AccountNumber
    csExpirationDate = MSR.ExpirationDate
    csTitle = MSR.Title
    csFirstName = MSR.FirstName
    csLastName = MSR.Surname
    csMiddleInitial = MSR.MiddleInitial
    ' A code of "201" gives 201; a blank or non-numeric code gives 0.
    Integer.TryParse(MSR.ServiceCode, ciServiceCode)
    csSuffix = MSR.Suffix

    'Release the Device
    Try
      ' coMsr is cleared after release, so the next StartSwipe skips closing it.
      coMsr.DataEventEnabled = False
      coMsr.DeviceEnabled = False
      coMsr.Release()
      coMsr.Close()
      coMsr = Nothing
      ShowLDMessage("Thank You")
    Catch ex As System.Exception
      ' A failure here is rethrown, so CreditCardScanned is not raised for that swipe.
      Throw ex
    End Try

    ' Raised last, after the thank-you is shown, so a handler may start the next swipe at once.
    RaiseEvent CreditCardScanned(True)
  End Sub

#End Region

  ''' <summary>
  ''' Returns the value from the last swipe, as do the properties below; before any swipe they give
  ''' empty strings and 0.
  ''' </summary>
  Public ReadOnly Property Account() As String
    Get
      Account = csAccount
    End Get
  End Property

  Public ReadOnly Property ExpirationDate() As String
    Get
      ExpirationDate = csExpirationDate
    End Get
  End Property

  Public ReadOnly Property Title() As String
    Get
      Title = csTitle
    End Get
  End Property

  Public ReadOnly Property FirstName() As String
    Get
      FirstName = csFirstName
    End Get
  End Property

  Public ReadOnly Property LastName() As String
    Get
      LastName = csLastName
    End Get
  End Property

  Public ReadOnly Property MiddleInitial() As String
    Get
      MiddleInitial = csMiddleInitial
    End Get
  End Property

  Public ReadOnly Property ServiceCode() As Integer
    Get
      ServiceCode = ciServiceCode
    End Get
  End Property

  Public ReadOnly Property Suffix() As String
    Get
      Suffix = csSuffix
    End Get
  End Property

End Class
