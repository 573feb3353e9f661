' Example caller: checks a package folder, loads a flash and an EEPROM image, and reads bytes from
' an address and count typed as into the tool's hex and decimal text boxes.
Module Program
	Function Main(args() As String) As Integer
		If args.Length <> 5 Then
			Console.WriteLine("usage: PACKAGE_FOLDER FLASH_HEX EEPROM_HEX ADDRESS COUNT")
			Return 2
		End If

		Console.WriteLine("CheckPackageFolder: " & CheckPackageFolder(args(0)))
		Console.WriteLine("FlagFilePackageCheck: " & FlagFilePackageCheck)
		Console.WriteLine("PackageType: " & PackageType & ", PackagePID: " & PackagePID & ", TargetType: " & TargetType)
		Console.WriteLine("MainCpu: " & FirmwareFile.MainCpu & ", RmCpu: " & FirmwareFile.RmCpu & ", Fpga: " & FirmwareFile.Fpga)
		If ChannelPlanFile IsNot Nothing Then
			' The last element is always the empty one the check keeps for the next plan.
			For i = 0 To UBound(ChannelPlanFile) - 1
				Console.WriteLine("Channel plan " & ChannelPlanFile(i).Destination & ": " & ChannelPlanFile(i).FileName)
			Next
		End If

		' A loader that returns False has already shown its message.
		If Not fncFileOpen(args(1)) Then Return 1
		For Each page In FlashRom
			Console.WriteLine("Flash " & Hex(page.PageStartAddress) & ": " & Bytes(page.data.Take(16)))
		Next

		If Not fncFileOpenEeprom(args(2)) Then Return 1
		For Each page In Eeprom
			Console.WriteLine("EEPROM " & Hex(page.PageStartAddress) & ": " & Bytes(page.data))
		Next

		Dim address = CorrectHex(Typed(args(3), AddressOf LimitCharForHex), 4)
		Dim count = CInt(Val(Typed(args(4), AddressOf LimitCharForDecimal)))
		If Not fncFileOpenHex(args(1)) Then Return 1
		Dim values = Enumerable.Range(CInt("&H" & address), count).Select(Function(a) FlashRom(a \ 256).data(a Mod 256))
		Console.WriteLine("Read " & address & ": " & Bytes(values))
		Return 0
	End Function

	' Passes each character through a KeyPress filter as a text box would, dropping those it blanks.
	Function Typed(text As String, filter As Func(Of KeyPressEventArgs, KeyPressEventArgs)) As String
		Return String.Concat(text.Select(Function(c) filter(New KeyPressEventArgs(c)).KeyChar).Where(Function(c) c <> Chr(0)))
	End Function

	Function Bytes(values As IEnumerable(Of Short)) As String
		Return String.Join(" ", values.Select(Function(b) b.ToString("X2")))
	End Function
End Module
