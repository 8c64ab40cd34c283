Namespace MUGLiveScan

	''' <summary>
	''' Finger positions, numbered as clsLSUICommon.GetPrintNumber gives them and as the device sends them.
	''' </summary>
	Public Enum Fingers As Integer
		RIGHTTHUMB = 1
		RIGHTINDEX = 2
		RIGHTMIDDLE = 3
		RIGHTRING = 4
		RIGHTLITTLE = 5
		LEFTTHUMB = 6
		LEFTINDEX = 7
		LEFTMIDDLE = 8
		LEFTRING = 9
		LEFTLITTLE = 10
		LEFTSLAP = 11
		LEFTWHORL = 12
		RIGHTWHORL = 13
		RIGHTSLAP = 14
		RIGHTWRITERSPALM = 15
		RIGHTLOWERPALM = 16
		RIGHTUPPERPALM = 17
		LEFTWRITERSPALM = 18
		LEFTLOWERPALM = 19
		LEFTUPPERPALM = 20
		LEFTFULLPALM = 21
		RIGHTFULLPALM = 22
		TWOTHUMBS = 23
	End Enum

End Namespace
