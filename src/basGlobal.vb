Module basGlobal
	''' <summary>
	''' One 256-byte flash page; each byte is held in a Short. Initialize allocates data.
	''' </summary>
	Public Structure FlashPage
		Dim PageStartAddress As Integer
		Dim data() As Short
		Public Sub Initialize()
			ReDim data(255)
		End Sub
	End Structure

	'One 32-byte EEPROM page. Initialize allocates data once; a page that has it keeps it.
	Public Structure EepromPage
		Dim PageStartAddress As Integer
		Dim data() As Short
		Public Sub Initialize()
			If data Is Nothing Then ReDim data(31)
		End Sub
	End Structure

	Public Structure ChannelPlan
		Dim FileName As String
		Dim Destination As String
	End Structure

	Public Structure FirmwareFiles
		Dim MainCpu As String
		Dim RmCpu As String
		Dim Fpga As String
	End Structure

	Public FlashRom() As FlashPage
	Public ReadFlashRom() As FlashPage
	Public Eeprom() As EepromPage
	Public ChannelPlanFile() As ChannelPlan
	Public FirmwareFile As FirmwareFiles
	Public PackageType As Short
	Public TargetType As Short
	Public PackagePID As String
	Public FlagFilePackageCheck As Boolean
End Module
