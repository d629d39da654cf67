''' <summary>
''' Declares the ASCII control codes 0x00 through 0x1F, the double quote (0x22) and DEL (0x7F) as
''' module-level Byte constants that any code in the project can use by name without qualification,
''' and builds CRLF as a two-character String by passing the CR and LF bytes through Chr, so the
''' same line ending is also available as text.
''' </summary>
Module ascii_constants
    '==========================================================================
    'Scanner/Flex constants
    '==========================================================================

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'ASCII constants
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Const NULL As Byte = &H0

    Public Const SOH As Byte = &H1
    Public Const STX As Byte = &H2
    Public Const ETX As Byte = &H3
    Public Const EOT As Byte = &H4
    Public Const ENQ As Byte = &H5
    Public Const ACK As Byte = &H6
    Public Const BEL As Byte = &H7
    Public Const BS As Byte = &H8
    Public Const HT As Byte = &H9
    Public Const LF As Byte = &HA
    Public Const VT As Byte = &HB
    Public Const FF As Byte = &HC
    Public Const CR As Byte = &HD
    Public Const SO As Byte = &HE
    Public Const SI As Byte = &HF
    Public Const DLE As Byte = &H10
    Public Const DC1 As Byte = &H11
    Public Const DC2 As Byte = &H12
    Public Const DC3 As Byte = &H13
    Public Const DC4 As Byte = &H14
    Public Const NAK As Byte = &H15
    Public Const SYN As Byte = &H16
    Public Const ETB As Byte = &H17
    Public Const CAN As Byte = &H18
    Public Const EM As Byte = &H19
    Public Const SUB_ As Byte = &H1A
    Public Const ESC As Byte = &H1B
    Public Const FS As Byte = &H1C
    Public Const GS As Byte = &H1D
    Public Const RS As Byte = &H1E
    Public Const US As Byte = &H1F


    Public Const DOUBLEQUOTES As Byte = &H22
    Public Const DEL As Byte = &H7F

    Public Const CRLF As String = Chr(CR) & Chr(LF)
End Module
