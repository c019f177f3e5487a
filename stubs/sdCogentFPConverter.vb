' Stand-in for the wrapper over the Cogent fingerprint SDK on the unit, which cannot be had here.
' In place of minutiae it makes a template from the image file's bytes (their SHA-256 digest), and
' it reports the SDK as not licensed on any unit: only a test's own call sets iSoftwareLicensed.

Option Strict On
Option Explicit On

Namespace DSVII_CogentFPConverterWrapper

  Public Class sdCogentFPConverter

    ''' <summary>
    ''' 0, not licensed, on every start. Only a test's own call sets it to 1.
    ''' </summary>
    Public Shared iSoftwareLicensed As Integer

    Private m_oTemplate() As Byte

    Public ReadOnly Property SoftwareLicensed() As Integer
      Get
        SoftwareLicensed = iSoftwareLicensed
      End Get
    End Property

    Public ReadOnly Property EnrollmentFpMinutiaTemplate() As Object
      Get
        EnrollmentFpMinutiaTemplate = m_oTemplate
      End Get
    End Property

    ''' <summary>
    ''' 3 with the template kept, 4 for an image with no finger to read.
    ''' </summary>
    Public Function EnrollImageFromFile(ByVal sFileName As String) As Integer

      Dim oTemplate() As Byte

      EnrollImageFromFile = 4

      oTemplate = ImageTemplate(sFileName)

      If oTemplate Is Nothing Then Exit Function

      m_oTemplate = oTemplate

      EnrollImageFromFile = 3

    End Function

    ''' <summary>
    ''' 2 match, 3 no match and 4 for an image with no finger to read.
    ''' </summary>
    Public Function VerifyFpImageFromFile(ByVal sFileName As String, ByVal oTemplate() As Byte) As Integer

      Dim oImageTemplate() As Byte

      VerifyFpImageFromFile = 4

      oImageTemplate = ImageTemplate(sFileName)

      If oImageTemplate Is Nothing Then Exit Function

      If oImageTemplate.SequenceEqual(oTemplate) Then
        VerifyFpImageFromFile = 2
      Else
        VerifyFpImageFromFile = 3
      End If

    End Function

    ''' <summary>
    ''' Nothing for an empty file or one whose bytes are all alike (a blank scan).
    ''' </summary>
    Private Function ImageTemplate(ByVal sFileName As String) As Byte()

      Dim oImage() As Byte = IO.File.ReadAllBytes(sFileName)

      ImageTemplate = Nothing

      If oImage.Distinct().Count() < 2 Then Exit Function

      ImageTemplate = Security.Cryptography.SHA256.HashData(oImage)

    End Function

  End Class

End Namespace
