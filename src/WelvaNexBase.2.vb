''' <summary>
''' These are the same names in the same order as the data-contract TCanType, unknown=0 through
''' Bin=12, so an integer cast maps one onto the other. Keep the two in step.
''' </summary>
Public Enum TCanType
	'   Used to identify what specific RPC to use. Since they are all named 
	'   differently perhaps we don't need this. However, translate to a includes
	'   for the CPP side.

	unknown            ' unknown 
	S8                 ' signed 8-bit integer
	U8                 ' unsigned 8-bit integer
	S16                ' signed 16-bit integer
	U16                'unsigned 16-bit integer
	S32                'signed 32-bit integer
	U32                'unsigned 32-bit integer
	S64                'signed 64-bit integer
	U64                'unsigned 64-bit integer
	F32                '32-bit floating point
	F64                '64-bit floating point
	STR                ' string
	Bin                '  binary data

End Enum

Friend Structure SDO_Object
    Public nodeID As Long
    Public sdIndex As Long
    Public sdSubIndex As Long
    Public valType As TCanType
End Structure

Friend Enum TCanAttr
	' To differentiate between entries that support Read/Write, ReadOnly, Or WriteOnly
	RW
	RO
	WO
	WhoCares
End Enum
