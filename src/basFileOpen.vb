' Loads Intel HEX firmware images into paged memory tables and checks a firmware package folder
' for a complete set of files. Three loaders read the file line by line and sort each record by
' its type field. The first two load the flash and EEPROM images into fixed-size pages held in
' module-level buffers and flush each page as it fills. The third places every byte directly at
' its absolute address. The module-level buffers and address counters are shared by all three
' loaders, so each loader resets them before it reads. The folder check sets global package, PID
' and target values from file names and returns a status code.
Option Strict Off
Option Explicit On
Imports System
Imports System.IO
Imports Microsoft.VisualBasic
Module basFileOpen
	''' <summary>
	''' Shell folder-picker API. The BROWSEINFO passed here carries the owner window, flags and the
	''' callback pointer in lpfn.
	''' </summary>
	Public Declare Function SHBrowseForFolder Lib "shell32.dll" (ByRef lpBrowseInfo As BROWSEINFO) As Integer
	''' <summary>
	''' Copies into pszPath the path that the item list returned by SHBrowseForFolder points to, so
	''' the buffer needs MAX_PATH characters.
	''' </summary>
	Public Declare Function SHGetPathFromIDList Lib "shell32.dll" (ByVal pidl As Integer, ByVal pszPath As String) As Integer
	Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
	Public Const MAX_PATH As Integer = 260
	''' <summary>
	''' BIF_ flags are combined with Or into BROWSEINFO.ulFlags.
	''' </summary>
	Public Const BIF_RETURNONLYFSDIRS As Integer = &H1s
	Public Const BIF_DONTGOBELOWDOMAIN As Integer = &H2
	Public Const BIF_STATUSTEXT As Integer = &H4
	Public Const BIF_RETURNFSANCESTORS As Integer = &H8s
	Public Const BIF_EDITBOX As Integer = &H10s
	Public Const BIF_VALIDATE As Integer = &H20s
	Public Const BIF_BROWSEFORCOMPUTER As Integer = &H1000s
	Public Const BIF_BROWSEFORPRINTER As Integer = &H2000s
	Public Const BIF_BROWSEINCLUDEFILES As Integer = &H4000s
	Public Const WM_USER As Integer = &H400s
	''' <summary>
	''' Message sent from the browse callback to preselect a folder by path string.
	''' </summary>
	Public Const BFFM_SETSELECTIONA As Decimal = (WM_USER + 102)
	Public Const BFFM_INITIALIZED As Short = 1

	Public Structure BROWSEINFO
		Dim hwndOwner As Integer
		Dim pidlRoot As Integer
		Dim pszDisplayName As String
		Dim lpszTitle As String
		Dim ulFlags As Integer
		Dim lpfn As Integer
		Dim lParam As String
		Dim iImage As Integer
	End Structure
	Public Delegate Sub BFFCallbackDelegate(ByVal p1 As Integer)

	''' <summary>
	''' Staging buffer for one 256-byte flash page, entries 0 to 255. Unwritten bytes hold &amp;HFF.
	''' </summary>
	Dim PageData(255) As Short
	''' <summary>
	''' Staging buffer for one 32-byte EEPROM page, entries 0 to 31.
	''' </summary>
	Dim PageDataEeprom(31) As Short

	''' <summary>
	''' Upper address part taken from record types 2 and 4. The paged loaders multiply it by 65536
	''' to form the page start address.
	''' </summary>
	Dim OffsetAddress As Integer
	Dim CurrentAddress As Integer
	Dim StartAddress As Integer
	Dim PageDataIndex As Integer

	''' <summary>
	''' Returns the value it is given unchanged.
	''' </summary>
	Public Function GetPointer(ByRef lngAddressOf As Integer) As Integer
		GetPointer = lngAddressOf
	End Function

	''' <summary>
	''' Browse dialog callback. When the dialog reports BFFM_INITIALIZED, it selects the path passed
	''' in lpData so the dialog opens on that folder. It returns 0 for every message.
	''' </summary>
	Public Function BFFCallback(ByVal hwnd As Integer, ByVal uMsg As Integer, ByVal lParam As Integer, ByVal lpData As Integer) As Integer

		If uMsg = BFFM_INITIALIZED Then
			SendMessage(hwnd, BFFM_SETSELECTIONA, True, lpData)
		End If
	End Function

	''' <summary>
	''' Loads a flash image into FlashRom as a list of 256-byte pages, each with its absolute start
	''' address. Pages come in the order the data fills them. It returns False after showing the
	''' error text if any step fails.
	''' </summary>
	Public Function fncFileOpen(ByRef FileName As String) As Boolean
		On Error GoTo ErrHandler
		Dim ByteIndex As Short

		' Starts FlashRom with one page of &HFF, so a file without data still leaves one blank
		' page.
		ReDim FlashRom(0)
		FlashRom(0).Initialize()

		For ByteIndex = 0 To UBound(PageData)
			PageData(ByteIndex) = &HFFs
			FlashRom(0).data(ByteIndex) = PageData(ByteIndex)
		Next

		OffsetAddress = 0
		PageDataIndex = 0
		CurrentAddress = 0
		StartAddress = 0

		Dim i As Integer

		Dim chunk As String
		Dim ByteCount As Short
		Dim Recordtype As Short

		' Reads with the system ANSI code page. Each line is one record ":LLAAAATT data CC", where
		' LL is the byte count, AAAA the address, TT the type and the data starts at character 10.
		Dim FileReader As New StreamReader(FileName, System.Text.Encoding.Default)

		chunk = ""
		While FileReader.Peek <> -1
			chunk = FileReader.ReadLine

			' Toss the first 7 bytes (punctuation)
			Recordtype = Val("&H" & Mid(chunk, 8, 2) & "&")

			Select Case Recordtype

				Case 2
					' Extended segment address record. The segment is scaled so that times 65536
					' it gives the base: segment 2000 hex gives 2, which gives base 20000 hex.
					OffsetAddress = Val("&H" & Mid(chunk, 10, 4) & "&") / &H1000
					PageDataIndex = 0
					CurrentAddress = 0
				Case 4
					' Extended linear address record: this value supplies the upper 16 address
					' bits directly.
					OffsetAddress = Val("&H" & Mid(chunk, 10, 4) & "&")
					PageDataIndex = 0
					CurrentAddress = 0
				Case 0
					ByteCount = Val("&H" & Mid(chunk, 2, 2) & "&")

					CurrentAddress = Val("&H" & Mid(chunk, 4, 4) & "&")
					' The low byte of the record address is the position inside the 256-byte page,
					' so bytes land at their true page offset.
					PageDataIndex = Val("&H" & Mid(chunk, 4, 4) & "&") And &HFFs


					For i = 0 To ByteCount - 1
						PageData(PageDataIndex) = Val("&H" & Mid(chunk, 10 + i * 2, 2) & "&")
						PageDataIndex = PageDataIndex + 1

						' The page is full. CurrentAddress still points at the last byte written,
						' so subtracting 255 gives the page start. For example, 16 bytes at 10F0
						' hex fill the page when CurrentAddress is 10FF hex, which gives a start
						' of 1000 hex.
						If PageDataIndex = 256 Then
							PageDataIndex = 0
							StartAddress = OffsetAddress * 65536 + CurrentAddress - 255
							FlashRom(UBound(FlashRom)).PageStartAddress = StartAddress
							For ByteIndex = 0 To UBound(PageData)
								FlashRom(UBound(FlashRom)).data(ByteIndex) = PageData(ByteIndex)
								PageData(ByteIndex) = &HFFs
							Next
							' After a full page is stored, an empty page is appended so the next
							' page has a slot to go into.
							ReDim Preserve FlashRom(UBound(FlashRom) + 1)
							FlashRom(UBound(FlashRom)).Initialize()
						End If
						CurrentAddress = CurrentAddress + 1
					Next
				Case 1

					' End-of-file record flushes the partial page. CurrentAddress is one past the
					' last byte, and PageDataIndex counts the bytes used in the page. After a last
					' byte at 1234 hex, this gives 1235 − 35 = 1200 hex.
					StartAddress = OffsetAddress * 65536 + CurrentAddress - PageDataIndex
					FlashRom(UBound(FlashRom)).PageStartAddress = StartAddress
					For ByteIndex = 0 To UBound(PageData)
						FlashRom(UBound(FlashRom)).data(ByteIndex) = PageData(ByteIndex)
						PageData(ByteIndex) = &HFFs
					Next
					PageDataIndex = 0

			End Select
		End While
		FileReader.Close()

		fncFileOpen = True
		Exit Function


ErrHandler:

		If FileReader IsNot Nothing Then FileReader.Close()
		MsgBox(Err.Description)
		fncFileOpen = False
		Exit Function
	End Function


	''' <summary>
	''' Same paging scheme as fncFileOpen, but for Eeprom with 32-byte pages. The offset mask is 1F
	''' hex and the full-page start is CurrentAddress − 31.
	''' </summary>
	Public Function fncFileOpenEeprom(ByRef FileName As String) As Boolean
		On Error GoTo ErrHandler
		Dim ByteIndex As Short

		' Eeprom begins as one page of &HFF, built from the freshly reset PageDataEeprom.
		ReDim Eeprom(0)
		Eeprom(0).Initialize()

		For ByteIndex = 0 To UBound(PageDataEeprom)
			PageDataEeprom(ByteIndex) = &HFFs
			Eeprom(0).data(ByteIndex) = PageDataEeprom(ByteIndex)
		Next

		OffsetAddress = 0
		PageDataIndex = 0
		CurrentAddress = 0
		StartAddress = 0

		Dim i As Integer

		Dim chunk As String
		Dim ByteCount As Short
		Dim Recordtype As Short

		Dim FileReader As New StreamReader(FileName, System.Text.Encoding.Default)

		chunk = ""
		While FileReader.Peek <> -1
			chunk = FileReader.ReadLine

			' Toss the first 7 bytes (punctuation)

			Recordtype = Val("&H" & Mid(chunk, 8, 2) & "&")

			Select Case Recordtype

				Case 2
					OffsetAddress = Val("&H" & Mid(chunk, 10, 4) & "&") / &H1000
					PageDataIndex = 0
					CurrentAddress = 0
				Case 4
					OffsetAddress = Val("&H" & Mid(chunk, 10, 4) & "&")
					PageDataIndex = 0
					CurrentAddress = 0
				Case 0
					ByteCount = Val("&H" & Mid(chunk, 2, 2) & "&")

					CurrentAddress = Val("&H" & Mid(chunk, 4, 4) & "&")
					PageDataIndex = Val("&H" & Mid(chunk, 4, 4) & "&") And &H1Fs


					For i = 0 To ByteCount - 1
						PageDataEeprom(PageDataIndex) = Val("&H" & Mid(chunk, 10 + i * 2, 2) & "&")
						PageDataIndex = PageDataIndex + 1

						If PageDataIndex = 32 Then
							PageDataIndex = 0
							' For example, bytes ending at 003F hex fill the page from 0020 hex.
							StartAddress = OffsetAddress * 65536 + CurrentAddress - 31
							Eeprom(UBound(Eeprom)).PageStartAddress = StartAddress
							For ByteIndex = 0 To UBound(PageDataEeprom)
								Eeprom(UBound(Eeprom)).data(ByteIndex) = PageDataEeprom(ByteIndex)
								PageDataEeprom(ByteIndex) = &HFFs
							Next
							ReDim Preserve Eeprom(UBound(Eeprom) + 1)
							Eeprom(UBound(Eeprom)).Initialize()
						End If
						CurrentAddress = CurrentAddress + 1
					Next
				Case 1

					' Same page-start calculation as the flash loader: the first address past the
					' data minus the bytes used in this page.
					StartAddress = OffsetAddress * 65536 + CurrentAddress - PageDataIndex
					Eeprom(UBound(Eeprom)).PageStartAddress = StartAddress
					For ByteIndex = 0 To UBound(PageDataEeprom)
						Eeprom(UBound(Eeprom)).data(ByteIndex) = PageDataEeprom(ByteIndex)
						PageDataEeprom(ByteIndex) = &HFFs
					Next

					' When data ran past address 4095, the empty last array element is removed after
					' the flush; the page before it keeps its data.
					If CurrentAddress > 4095 Then
						ReDim Preserve Eeprom(UBound(Eeprom) - 1)
						Eeprom(UBound(Eeprom)).Initialize()
					End If

					PageDataIndex = 0

			End Select
		End While

		FileReader.Close()

		fncFileOpenEeprom = True
		Exit Function


ErrHandler:

		If FileReader IsNot Nothing Then FileReader.Close()
		MsgBox(Err.Description)
		fncFileOpenEeprom = False
		Exit Function
	End Function


	''' <summary>
	''' Loads a flash image as a flat memory map. Byte address A goes to FlashRom(A \ 256).data(A
	''' Mod 256). ReadFlashRom grows in step, so both tables always have the same page count and
	''' page addresses.
	''' </summary>
	Public Function fncFileOpenHex(ByRef FileName As String) As Boolean
		On Error GoTo ErrHandler
		Dim ByteIndex As Short

		' ReadFlashRom page 0 is set to zeros here, while pages added later are filled with &HFF.
		ReDim FlashRom(0)
		FlashRom(0).Initialize()
		ReDim ReadFlashRom(0)
		ReadFlashRom(0).Initialize()

		For ByteIndex = 0 To UBound(PageData)
			PageData(ByteIndex) = &HFFs
			FlashRom(0).data(ByteIndex) = PageData(ByteIndex)
			ReadFlashRom(0).data(ByteIndex) = 0
		Next

		OffsetAddress = 0
		PageDataIndex = 0
		CurrentAddress = 0
		StartAddress = 0

		Dim i As Integer

		Dim chunk As String
		Dim ByteCount As Short
		Dim Recordtype As Short

		Dim FileReader As New StreamReader(FileName, System.Text.Encoding.Default)

		chunk = ""
		While FileReader.Peek <> -1
			chunk = FileReader.ReadLine

			' Toss the first 7 bytes (punctuation)

			Recordtype = Val("&H" & Mid(chunk, 8, 2) & "&")

			Select Case Recordtype

				Case 2
					' Here OffsetAddress is already the full byte base: the segment times 16.
					OffsetAddress = Val("&H" & Mid(chunk, 10, 4) & "&") * &H10
				Case 4
					' Here the linear upper word times 10000 hex gives the byte base. Word 0001
					' becomes 10000 hex.
					OffsetAddress = Val("&H" & Mid(chunk, 10, 4) & "&") * &H10000
				Case 0
					ByteCount = Val("&H" & Mid(chunk, 2, 2) & "&")

					' Absolute address of the first data byte in this record.
					CurrentAddress = Val("&H" & Mid(chunk, 4, 4) & "&") + OffsetAddress

					For i = 0 To ByteCount - 1
						' Adds &HFF pages until the page that holds CurrentAddress exists. A jump
						' to a high address fills every page in between.
						While UBound(FlashRom) < CurrentAddress \ 256
							ReDim Preserve FlashRom(UBound(FlashRom) + 1)
							FlashRom(UBound(FlashRom)).Initialize()

							ReDim Preserve ReadFlashRom(UBound(ReadFlashRom) + 1)
							ReadFlashRom(UBound(ReadFlashRom)).Initialize()

							For ByteIndex = 0 To 255
								FlashRom(UBound(FlashRom)).data(ByteIndex) = &HFFs
								ReadFlashRom(UBound(ReadFlashRom)).data(ByteIndex) = &HFFs
							Next

							' Page N starts at N × 256, so the start address never depends on the
							' file's record order.
							FlashRom(UBound(FlashRom)).PageStartAddress = UBound(FlashRom) * 256
							ReadFlashRom(UBound(ReadFlashRom)).PageStartAddress = UBound(ReadFlashRom) * 256
						End While

						' For example, address 1234 hex writes page 12 hex, byte 34 hex. Later
						' records at the same address overwrite earlier ones.
						FlashRom(CurrentAddress \ 256).data(CurrentAddress Mod 256) = Val("&H" & Mid(chunk, 10 + i * 2, 2) & "&")
						CurrentAddress = CurrentAddress + 1
					Next

				' End-of-file needs no flush, because bytes are already in place. Reading
				' continues until the stream is exhausted.
				Case 1
			End Select
		End While

		FileReader.Close()

		fncFileOpenHex = True
		Exit Function


ErrHandler:

		If FileReader IsNot Nothing Then FileReader.Close()
		MsgBox(Err.Description)
		fncFileOpenHex = False
		Exit Function
	End Function


	''' <summary>
	''' Pads with leading zeros up to Length characters, but only when the input is shorter than 4
	''' characters. "1A" with Length 4 gives "001A", while a 5-character input comes back as is.
	''' </summary>
	Public Function CorrectHex(ByVal InputString As String, ByRef Length As Integer) As String
		Dim i As Integer
		Dim TempStr As String

		i = 0
		TempStr = ""

		If Len(InputString) < 4 Then
			For i = 1 To Length - Len(InputString)
				TempStr = TempStr & "0"
			Next
			InputString = TempStr & InputString
		End If

		CorrectHex = InputString
	End Function


	''' <summary>
	''' KeyPress filter for hex fields. Hex digits and backspace pass, lowercase a–f becomes
	''' uppercase, and any other key becomes Chr(0). It returns the same event object.
	''' </summary>
	Public Function LimitCharForHex(ByVal e As System.Windows.Forms.KeyPressEventArgs) As System.Windows.Forms.KeyPressEventArgs
		Select Case e.KeyChar
			Case "A"c To "F"c, "0"c To "9"c, Chr(8)

			Case "a"c To "f"c
				e.KeyChar = CChar(StrConv(CStr(e.KeyChar), VbStrConv.Uppercase))
			Case Else
				e.KeyChar = Chr(0)
		End Select

		LimitCharForHex = e
	End Function

	'Limit input to decimal digits.
	Public Function LimitCharForDecimal(ByVal e As System.Windows.Forms.KeyPressEventArgs) As System.Windows.Forms.KeyPressEventArgs
		Select Case e.KeyChar
			Case "0"c To "9"c, Chr(8)

			Case Else
				e.KeyChar = Chr(0)
		End Select

		LimitCharForDecimal = e
	End Function

	''' <summary>
	''' Scans a folder and sorts file names by the markers "Channel_Plan_", "_CPU_", "_RM_" and
	''' "_FPGA_". It sets PackageType, PackagePID, TargetType and FlagFilePackageCheck, then returns
	''' 3 when the package is complete and 7 when it is not. An empty name or a missing folder
	''' returns 0.
	''' </summary>
	Public Function CheckPackageFolder(ByRef tmpFolderName As String) As Short
		Dim FileName As String
		Dim DestinationLength As Integer
		Dim FirmwareFileCount As Short
		Dim ErrCode As Short
		Dim portNames() As String
		portNames = System.IO.Ports.SerialPort.GetPortNames()

		If tmpFolderName = vbNullString Then
			' If tmpFolderName is Null then abort this function
			FlagFilePackageCheck = False
			Exit Function
		Else
			If Directory.Exists(tmpFolderName) Then
				FirmwareFileCount = 0
				ReDim ChannelPlanFile(0)
				' Dir lists matching names one at a time. Each later call to Dir() with no
				' arguments returns the next name, until it returns "".
				FileName = Dir(tmpFolderName & "\*.*", FileAttribute.Normal)
				Do While FileName <> ""
					' Look for Channel Plan file.
					If InStr(1, FileName, "Channel_Plan_", CompareMethod.Text) Then
						ChannelPlanFile(UBound(ChannelPlanFile)).FileName = FileName

						' Length of the text between the prefix and the next underscore. For
						' "Channel_Plan_AB_x.bin", InStr(14, …) finds 16, and 16 − 13 − 1 = 2,
						' which gives "AB".
						DestinationLength = InStr(Len("Channel_Plan_") + 1, FileName, "_", CompareMethod.Text) - Len("Channel_Plan_") - 1

						' The array grows only for a usable destination, so its last slot is
						' always empty and UBound equals the count of valid plans.
						If DestinationLength > 0 And DestinationLength < Len(FileName) Then
							ChannelPlanFile(UBound(ChannelPlanFile)).Destination = Mid(FileName, Len("Channel_Plan_") + 1, DestinationLength)
							'Insert new element to ChannelPlanFile array
							ReDim Preserve ChannelPlanFile(UBound(ChannelPlanFile) + 1)
						End If

					ElseIf InStr(1, FileName, "_CPU_", CompareMethod.Text) Then
						FirmwareFile.MainCpu = FileName

						' InStr returns a position, and any non-zero position counts as True. The
						' model prefix in the CPU file name selects PackageType and PackagePID. An
						' unknown prefix clears PackagePID but leaves PackageType as it was.
						If InStr(FirmwareFile.MainCpu, "DWT-B01_", CompareMethod.Text) Then
							'DWT-B01_V1
							If InStr(FirmwareFile.MainCpu, "V1", CompareMethod.Text) Then
								PackageType = 1
								PackagePID = "PID_0363"

							Else
								PackageType = 2
								PackagePID = "PID_04C5"

							End If
						ElseIf InStr(FirmwareFile.MainCpu, "DWT-P01_", CompareMethod.Text) Then
							'DWT-P01_V1
							If InStr(FirmwareFile.MainCpu, "V1", CompareMethod.Text) Then
								PackageType = 1
								PackagePID = "PID_03D2"
							Else
								PackageType = 2
								PackagePID = "PID_04EC"
							End If
						ElseIf InStr(FirmwareFile.MainCpu, "DWM-01_", CompareMethod.Text) Then
							'DWM-01_V1
							PackageType = 2
							PackagePID = "PID_03F5"
						ElseIf InStr(FirmwareFile.MainCpu, "DWR-S01D_", CompareMethod.Text) Then
							'DWR-S01D_B1
							PackageType = 1
							PackagePID = "PID_0364"

						ElseIf InStr(FirmwareFile.MainCpu, "DWR-S02D_", CompareMethod.Text) Then
							'DWR-S02D_A1
							PackageType = 1
							PackagePID = "PID_06A6"
						ElseIf InStr(FirmwareFile.MainCpu, "DWM-02_", CompareMethod.Text) Then
							'DWM-02_A1
							PackageType = 2
							PackagePID = "PID_06AF"
						ElseIf InStr(FirmwareFile.MainCpu, "DWT-B01N_", CompareMethod.Text) Then
							'DWT-B01N_
							If InStr(FirmwareFile.MainCpu, "_V1_", CompareMethod.Text) Then
								PackageType = 3
								PackagePID = "PID_097F"
							ElseIf InStr(FirmwareFile.MainCpu, "_V2_", CompareMethod.Text) Then
								PackageType = 5
								PackagePID = "PID_0B92"
							Else
								PackagePID = ""
							End If
						ElseIf InStr(FirmwareFile.MainCpu, "DWM-02N_", CompareMethod.Text) Then
							'DWM-02N_V1
							PackageType = 3
							PackagePID = "PID_0980"
						ElseIf InStr(FirmwareFile.MainCpu, "DWR-S02DN_", CompareMethod.Text) Then
							'DWR-S02DN_V1
							PackageType = 4
							PackagePID = "PID_0A98"
						ElseIf InStr(FirmwareFile.MainCpu, "DWR-P01DN_", CompareMethod.Text) Then
							'DWR-P01DN_V1
							PackageType = 4
							PackagePID = "PID_0A99"
						ElseIf InStr(FirmwareFile.MainCpu, "DWM-03N_", CompareMethod.Text) Then
							'DWM-03N_V1
							PackageType = 5
							PackagePID = "PID_0A9A"
						ElseIf InStr(FirmwareFile.MainCpu, "DWT-P01N_", CompareMethod.Text) Then
							'DWT-P01N_V1
							PackageType = 5
							PackagePID = "PID_0C4E"
						ElseIf InStr(FirmwareFile.MainCpu, "DWT-B03R_", CompareMethod.Text) Then
							'DWT-B03R_V1
							PackageType = 5
							PackagePID = "PID_0C78"
						Else
							PackagePID = ""
						End If
						' FirmwareFileCount counts CPU, RM and FPGA files. A second file of the
						' same kind raises the count, which makes the check below fail, and its
						' name replaces the earlier one.
						FirmwareFileCount = FirmwareFileCount + 1
					ElseIf InStr(1, FileName, "_RM_", CompareMethod.Text) Then
						FirmwareFile.RmCpu = FileName
						FirmwareFileCount = FirmwareFileCount + 1

					ElseIf InStr(1, FileName, "_FPGA_", CompareMethod.Text) Then
						FirmwareFile.Fpga = FileName
						FirmwareFileCount = FirmwareFileCount + 1
					End If

					FileName = Dir()
				Loop

				' PackageType 2 needs the CPU and RM files. Types 1, 3, 4 and 5 also need the FPGA
				' file. Every type needs a PID and at least one channel plan, and the exact file
				' count guards against extras.
				Select Case PackageType
					Case 2
						' Package of Main CPU and RM CPU
						'------------------------------------------------------------------------
						If PackagePID = "" Or FirmwareFile.RmCpu = "" Or UBound(ChannelPlanFile) = 0 Or FirmwareFileCount <> 2 Then
							FlagFilePackageCheck = False
							ErrCode = 7
						Else
							FlagFilePackageCheck = True
							ErrCode = 3
						End If

					Case 1, 3, 4, 5
						' Package of Main CPU, RM CPU and FPGA
						'------------------------------------------------------------------------
						If PackagePID = "" Or FirmwareFile.RmCpu = "" Or FirmwareFile.Fpga = "" Or UBound(ChannelPlanFile) = 0 Or FirmwareFileCount <> 3 Then
							FlagFilePackageCheck = False
							ErrCode = 7
						Else
							FlagFilePackageCheck = True
							ErrCode = 3
						End If

					' PackageType 0 means no recognised CPU file, so the package fails. Any other
					' unlisted type leaves ErrCode at 0.
					Case 0
						FlagFilePackageCheck = False
						ErrCode = 7
				End Select

				' TargetType is chosen from the CPU file's model prefix. If no prefix matches, the
				' previous value is kept.
				If InStr(1, FirmwareFile.MainCpu, "DWT-B01_", CompareMethod.Text) <> 0 Or InStr(1, FirmwareFile.MainCpu, "DWT-P01_", CompareMethod.Text) <> 0 Or InStr(1, FirmwareFile.MainCpu, "DWM-01_", CompareMethod.Text) <> 0 Or InStr(1, FirmwareFile.MainCpu, "DWM-02_", CompareMethod.Text) <> 0 Or InStr(1, FirmwareFile.MainCpu, "DWT-B01N_", CompareMethod.Text) <> 0 Or InStr(1, FirmwareFile.MainCpu, "DWM-02N_", CompareMethod.Text) <> 0 Or InStr(1, FirmwareFile.MainCpu, "DWM-03N_", CompareMethod.Text) <> 0 Or InStr(1, FirmwareFile.MainCpu, "DWT-P01N_", CompareMethod.Text) <> 0 Or InStr(1, FirmwareFile.MainCpu, "DWT-B03R_", CompareMethod.Text) <> 0 Then
					TargetType = 1
				ElseIf InStr(1, FirmwareFile.MainCpu, "DWR-S01D_", CompareMethod.Text) Then
					TargetType = 3

				ElseIf InStr(1, FirmwareFile.MainCpu, "DWR-S02D_", CompareMethod.Text) Then
					TargetType = 3

				ElseIf InStr(1, FirmwareFile.MainCpu, "DWR-S02DN_", CompareMethod.Text) Then
					TargetType = 3
				ElseIf InStr(1, FirmwareFile.MainCpu, "DWR-P01DN_", CompareMethod.Text) Then
					TargetType = 2
				End If
			End If

		End If

		' Only codes 3, 7, 9 and 10 are passed back. Any other ErrCode leaves the result at 0.
		Select Case ErrCode
			Case 10
				CheckPackageFolder = 10
			Case 7
				CheckPackageFolder = 7
			Case 9
				CheckPackageFolder = 9
			Case 3
				CheckPackageFolder = 3
		End Select

	End Function
End Module
