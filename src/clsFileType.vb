' Holds the name, folder, dates and size of one file, read from disk through FileInfo or set
' directly, and optionally its whole content as bytes. ReadFileDetails fills the details and
' LoadContent reads the bytes from the stored full path, so the content can only be loaded after
' the details. The constructors run these in that order, and ReadFileDetailsPlusContent combines
' both, succeeding only when both do.
Imports System.IO
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class clsFileType

	Private mvarFilenameOnly As String = ""
	Private mvarFileWithPath As String = "" 'FullName
	Private mvarPathOnly As String = ""
	Private mvarCreateDate As Date
	Private mvarModDate As Date
	Private mvarSize As Long
	Private mvarMBSize As Double
	Private mvarContent() As Byte

	''' <summary>
	''' Returns the stored array itself, which is Nothing until LoadContent succeeds.
	''' </summary>
	Public ReadOnly Property strContent() As Byte()
		Get
			strContent = mvarContent
		End Get
	End Property

	Public Sub New()

	End Sub

	'Constructor 1
	Public Sub New(ByVal sFilename As String)
		If ReadFileDetails(sFilename) = False Then
			Finalize()
		End If
	End Sub
	'Constructor 2
	Public Sub New(ByVal sFilename As String, ByVal ReadContent As Boolean)
		' With ReadContent False only the details are read, and the content stays empty.
		If ReadFileDetails(sFilename) = False Then
			Finalize()
			Return
		End If
		If ReadContent Then
			If LoadContent() = False Then
				Finalize()
			End If
		End If
	End Sub

	Public ReadOnly Property strFilenameOnly As String
		Get
			strFilenameOnly = mvarFilenameOnly
		End Get
	End Property

	Public ReadOnly Property strPathOnly As String
		Get
			strPathOnly = mvarPathOnly
		End Get
	End Property

	Public ReadOnly Property strFileWithPath As String
		Get
			strFileWithPath = mvarFileWithPath
		End Get
	End Property

	Public ReadOnly Property dFileCreateDate() As Date
		Get
			dFileCreateDate = mvarCreateDate
		End Get
	End Property

	Public ReadOnly Property dFileModDate() As Date
		Get
			dFileModDate = mvarModDate
		End Get
	End Property

	Public ReadOnly Property lFileSize() As Long
		Get
			lFileSize = mvarSize
		End Get
	End Property

	Public ReadOnly Property MBSize() As Double
		Get
			MBSize = mvarMBSize
		End Get
	End Property


	''' <summary>
	''' Any exception gives False; fields already assigned before the failing step keep their new
	''' values.
	''' </summary>
	Public Function ReadFileDetails(Filename As String) As Boolean
		Dim bRtn As Boolean = True
		Try
			Dim fInfo As FileInfo = New FileInfo(Filename)
			mvarCreateDate = fInfo.CreationTime
			mvarSize = fInfo.Length
			' The divisor is 1024 * 1000 = 1,024,000, so a 2,048,000-byte file gives 2.0.
			mvarMBSize = fInfo.Length / (1024 * 1000)
			mvarFilenameOnly = Path.GetFileName(Filename)
			mvarFileWithPath = Filename
			mvarPathOnly = Path.GetDirectoryName(Filename)
			mvarModDate = File.GetLastWriteTime(Filename)
		Catch ex As Exception
			bRtn = False
		End Try
		Return bRtn
	End Function

	''' <summary>
	''' Fills the details without touching the disk; MBSize and the content keep their previous
	''' values.
	''' </summary>
	Public Sub SetFileDetails(CreateDate As Date, Moddate As Date, FileWithPath As String, Size As Long)
		mvarCreateDate = CreateDate
		mvarModDate = Moddate
		mvarSize = Size
		mvarFilenameOnly = Path.GetFileName(FileWithPath)
		mvarFileWithPath = FileWithPath
		mvarPathOnly = Path.GetDirectoryName(FileWithPath)
	End Sub

	Public Function ReadFileDetailsPlusContent(Filename As String) As Boolean
		Dim bRtn As Boolean = False
		Try
			If ReadFileDetails(Filename) Then
				If LoadContent() Then
					bRtn = True
				End If
			End If
		Catch ex As Exception

		End Try
		Return bRtn
	End Function

	Public Function LoadContent() As Boolean
		Dim bln As Boolean = False

		Try
			' An empty file name means no details were set, so nothing is read and False is
			' returned.
			If strFilenameOnly <> "" Then
				mvarContent = File.ReadAllBytes(strFileWithPath)
				bln = True
			End If
		Catch ex As Exception
		End Try
		Return bln
	End Function
End Class
End Namespace
