' Carries the settings for one steganography run as plain properties with no validation: a coding
' type set at construction, two bitmaps, a byte payload and three flags.
Imports System.Drawing

Public Class Steg_Parameters

    ''' <summary>
    ''' Only the coding type is required here; the images and Data start as Nothing and Encoding as
    ''' False until a caller sets them.
    ''' </summary>
    Public Sub New(ByVal Coding_Type As Steg_Engine.Steg_Type)
        CodingType = Coding_Type
    End Sub

    Private _CodingType As Steg_Engine.Steg_Type

    Public Property CodingType() As Steg_Engine.Steg_Type
        Get
            Return _CodingType
        End Get
        Set(ByVal value As Steg_Engine.Steg_Type)
            _CodingType = value
        End Set
    End Property
    Private _Image1 As Bitmap
    Public Property Image1() As Bitmap
        Get
            Return _Image1
        End Get
        Set(ByVal value As Bitmap)
            _Image1 = value
        End Set
    End Property
    Private _Image2 As Bitmap
    Public Property Image2() As Bitmap
        Get
            Return _Image2
        End Get
        Set(ByVal value As Bitmap)
            _Image2 = value
        End Set
    End Property
    ''' <summary>
    ''' The getter and setter pass the array reference itself, so changes made to the array by any
    ''' holder show through this property.
    ''' </summary>
    Private _Data() As Byte
    Public Property Data() As Byte()
        Get
            Return _Data
        End Get
        Set(ByVal value As Byte())
            _Data = value
        End Set
    End Property

    Private _ScaleImg As Boolean = False
    Public Property ScaleImg() As Boolean
        Get
            Return _ScaleImg
        End Get
        Set(ByVal value As Boolean)
            _ScaleImg = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so progress is reported unless a caller turns it off.
    ''' </summary>
    Private _ReportProgress As Boolean = True
    Public Property ReportProgress() As Boolean
        Get
            Return _ReportProgress
        End Get
        Set(ByVal value As Boolean)
            _ReportProgress = value
        End Set
    End Property

    Private _Encoding As Boolean
    Public Property Encoding() As Boolean
        Get
            Return _Encoding
        End Get
        Set(ByVal value As Boolean)
            _Encoding = value
        End Set
    End Property

End Class
