Namespace App.SerialTransfer
	''' <summary>
	''' Class holding all global routines.
	''' </summary>
	Module FrameBuffer

		''' <summary>
		''' Fill the transmit buffer from location start to start+length with &amp;H1A.
		''' </summary>
		Friend Sub FillMarkers( _
		    ByVal start As Integer, _
		    ByVal length As Integer)
			For i As Integer = 0 To length - 1
				TapiCommNative._readBuffer(start + i) = &H1A
			Next
		End Sub

		''' <summary>
		''' Checks bytes in a buffer from the end backwards until it finds one that is not the fill character &amp;H1A.
		''' </summary>
		Friend Function FindLastGap( _
		    ByVal count As Integer) As Object

			For j As Integer = 0 To count - 1
				' Data starts at index 3, so offset n sits at index 2+n; the scan runs from index
				' 2+count down to index 3.
				If TapiCommNative._writeBuffer(2 + count - j) <> &H1A Then

					Return count - j
				End If
			Next

			' Zero means every checked byte is &H1A, or count is zero.
			Return 0
		End Function

		''' <summary>
		'''  Build and send the first block: 1, 0, &amp;HFF, 128 zero bytes and the CRC16.
		''' </summary>
		Friend Sub SendEndOfBatch()
			TapiCommNative._readBuffer(0) = 1
			TapiCommNative._readBuffer(1) = 0
			TapiCommNative._readBuffer(2) = &HFF
			For i As Short = 0 To 127
				TapiCommNative._readBuffer(3 + i) = 0
			Next
			' CRC covers only the 128 data bytes at indices 3 to 130, and must run after they are
			' zeroed.
			TapiCommNative.CRC16(3, 128, False)
			TapiCommNative._readBuffer(131) = TapiCommNative._crcHigh
			TapiCommNative._readBuffer(132) = TapiCommNative._crcLow
			' 3 header + 128 data + 2 CRC = 133 bytes.
			TapiCommNative.TxData(0, 133)
		End Sub

		''' <summary>
		''' Add up the characters from the first to the last parameter. <BR/>
		''' Return checksum in the end.
		''' </summary>
		Friend Function ComputeChecksum( _
		                ByVal start As Integer, _
		                ByVal length As Integer, _
		                ByVal useWriteBuffer As Boolean _
		                ) As Byte
			' Integer sum, since a Byte would overflow; for example, 200 + 100 = 300, Mod 256
			' gives 44.
			Dim chksum As Integer = 0
			For i As Integer = 0 To length - 1
				If Not useWriteBuffer Then
					chksum += TapiCommNative._readBuffer(start + i)
				Else
					chksum += TapiCommNative._writeBuffer(start + i)
				End If
			Next

			Return CByte(chksum Mod 256)
		End Function

		''' <summary>
		''' Create a special character sequence to clear the GPRS modules UART-Input-buffer
		''' </summary>
		Friend Sub SendCancel()

			For i As Integer = 0 To 2
				TapiCommNative._readBuffer(i) = &H18
			Next
			For i As Integer = 0 To 2
				TapiCommNative._readBuffer(3 + i) = &H8
			Next

			' Overwrites indices 0 to 5 of the transmit buffer.
			TapiCommNative.TxData(0, 6)

		End Sub

	End Module
End Namespace
