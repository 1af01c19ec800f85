Imports System

Namespace Global.Beldavia.CabDotNet
	''' <summary>
	'''	Specifies the type of compression for CAB files.
	''' </summary>
	<Flags>
	Public Enum FciCompression
		' These constants come from the FCI.H module in the Cabinet SDK
		' Microsoft Cabinet (distribution unit for setup media and the 
		' iexplore.exe downloading Add-Ons picture) format constants
		' used by FCICreate 
		MaskType = &H000F
		''' <summary>
		''' Being zero, HasFlag(None) is always True; mask with MaskType and compare instead.
		''' </summary>
		None = &H0000  ' see _tcompNONE         = tcompTYPE_NONE        |   // 0x0000 
		MsZip = &H0001  ' see _tcompMSZIP        = tcompTYPE_MSZIP       |   // 0x0001 
		Quantum = &H0002  ' see _tcompQUANTUM     = tcompTYPE_QUANTUM     |   // 0x0002 
		Lzx = &H0003   ' see _tcompLZX ( (tcompTYPE_LZX | tcompLZX_WINDOW_HI >> tcompSHIFT_LZX_WINDOW )	// 0x0003 
		Bad = &H000F  ' see _tcompBAD //	0x000F 


		MaskLzxWindow = &H1F00  ' see _tcompMASK_LZX_WINDOW  ((TCOMPints) (0x000F << _tcompSHIFT_LZX_WINDOW))		
		LzxWindowLo = &H0F00  ' see _tcompLZX_WINDOW_LO   ((TCOMPints) (0x0F    << _tcompSHIFT_LZX_WINDOW))
		''' <summary>
		''' Equals &amp;H15 shifted left by ShiftLzxWindow; Or it with Lzx for the full code
		''' &amp;H1503.
		''' </summary>
		LzxWindowHi = &H1500  ' see _tcompLZX_WINDOW_HI   ((TCOMPints) (0x15    << _tcompSHIFT_LZX_WINDOW))
		''' <summary>
		''' Shift members are bit counts for building values, not flags to combine.
		''' </summary>
		ShiftLzxWindow = 8

		MaskQuantumLevel = &H00F0  ' see _tcompMASK_QUANTUM_LEVEL   ((TCOMPints) (0x000F << _tcompSHIFT_QUANTUM_LEVEL))	// 0x00F0 
		''' <summary>
		''' Quantum level occupies bits 4 to 7: level 1 is 1 shifted left by 4, giving &amp;H10.
		''' </summary>
		QuantumLevelLo = &H0010  ' see _tcompQUANTUM_LEVEL_LO    ((TCOMPints) (0x001  << _tcompSHIFT_QUANTUM_LEVEL))	// 0x0010 
		QuantumLevelHi = &H0070  ' see _tcompQUANTUM_LEVEL_HI    ((TCOMPints) (0x007  << _tcompSHIFT_QUANTUM_LEVEL))	// 0x0070 
		ShiftQuantumLevel = 4

		''' <summary>
		''' Same bits as MaskLzxWindow; the type in the low nibble decides which meaning applies.
		''' </summary>
		MaskQuantumMem = &H1F00  ' see _tcompMASK_QUANTUM_MEM      ((TCOMPints) (0x1F00))	// 0x1F00 
		QuantumMemLo = &H0A00  ' see _tcompQUANTUM_MEM_LO       ((TCOMPints) (0xA    << _tcompSHIFT_QUANTUM_MEM))	// 0x0A00 
		QuantumMemHi = &H1500  ' see _tcompQUANTUM_MEM_HI       ((TCOMPints) (0x15   << _tcompSHIFT_QUANTUM_MEM))	// 0x1500 
		ShiftQuantumMem = 8

		MaskReserved = &HE000  ' see _tcompMASK_RESERVED ((TCOMPints) 0xE000)
	End Enum

	''' <summary>
	'''	Status tokens passed to progress callback function.
	''' </summary>
	Public Enum FciStatus
		File
		Folder
		Cabinet
	End Enum


    ''' <summary>
    ''' Enumerates the various notification types that may be
    ''' passed to our callback function.
    ''' </summary>
    Public Enum FdiNotificationType
        CabinetInfo = 0
        PartialFile = 1
        CopyFile = 2
        CloseFileInfo = 3
        NextCabinet = 4
        Enumerate = 5
    End Enum

    ''' <summary>
    ''' Type of decryption operation
    ''' </summary>
    Public Enum FdiDecryptType
        NewCabinet = 0
        NewFolder = 1
        Decrypt = 2
    End Enum


    ''' <summary>
    ''' Define the error reporting constants.
    ''' </summary>
    Public Enum FciError
        ''' <summary>
        ''' Members after None count up from 1 implicitly, so inserting or reordering changes every
        ''' later code.
        ''' </summary>
        None = 0
        OpenSrc
        ReadSrc
        AllocFail
        TempFile
        BadCompressionType
        CabFile
        UserAbort
        MciFail
    End Enum
End Namespace
