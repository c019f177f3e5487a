Option Strict On
Option Explicit On

''' <summary>
''' Drives the matcher as the host would, on image and template files in a temporary folder. Every
''' test that sets the stand-in SDK's Shared licence value stays in this one class, so none run at
''' the same time.
''' </summary>
Public Class clsMatcherTests
  Implements IDisposable

  ''' <summary>
  ''' xUnit builds a new instance of this class for each test and disposes it afterwards, so every
  ''' test gets its own folder and matcher.
  ''' </summary>
  Private m_sFolder As String
  Private m_oMatcher As clsMUGPDAFPMatcherCogent
  Private m_bMatch As Boolean

  Public Sub New()

    m_sFolder = IO.Directory.CreateTempSubdirectory().FullName
    ' finger1 and finger2 hold different bytes, so the converter's templates, which are a SHA-256
    ' digest of those bytes, differ; blank.img has all its bytes alike, which the converter reads
    ' as an image with no finger.
    IO.File.WriteAllBytes(FilePath("finger1.img"), New Byte() {1, 2, 3})
    IO.File.WriteAllBytes(FilePath("finger2.img"), New Byte() {4, 5, 6})
    IO.File.WriteAllBytes(FilePath("blank.img"), New Byte() {7, 7, 7})

    ' The licence value is Shared, so it is set to 1 before each matcher is made; the unlicensed
    ' test sets it to 0, and the next test's constructor sets it back.
    sdCogentFPConverter.iSoftwareLicensed = 1
    m_oMatcher = NewMatcher()

  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose

    IO.Directory.Delete(m_sFolder, True)

  End Sub

  Private Function FilePath(ByVal sName As String) As String

    FilePath = IO.Path.Combine(m_sFolder, sName)

  End Function

  Private Function NewMatcher() As clsMUGPDAFPMatcherCogent

    NewMatcher = New clsMUGPDAFPMatcherCogent
    ' A failed InitMatcher fails the test at once; tests call NewMatcher again partway through so
    ' that a later step runs on a fresh matcher.
    Assert.Equal(0, NewMatcher.InitMatcher())

  End Function

  <Fact>
  Public Sub EnrollHoldsTheFinger()

    Assert.Equal(0, m_oMatcher.EnrollFingerFromFile(FilePath("finger1.img")))
    Assert.Equal(0, m_oMatcher.VerifyFingerFromFile(FilePath("finger1.img"), m_bMatch))
    Assert.True(m_bMatch)

  End Sub

  <Fact>
  Public Sub WrittenTemplateReplacesTheFileAndLoadsAsTheFinger()

    ' The file already holds 100 bytes, so the load below passes only if WriteTemplateToFile
    ' replaced them.
    IO.File.WriteAllBytes(FilePath("finger1.tpl"), New Byte(99) {})
    m_oMatcher.EnrollFingerFromFile(FilePath("finger1.img"))
    Assert.Equal(0, m_oMatcher.WriteTemplateToFile(FilePath("finger1.tpl")))

    m_oMatcher = NewMatcher()
    Assert.Equal(0, m_oMatcher.LoadTemplateFromFile(FilePath("finger1.tpl")))
    Assert.Equal(0, m_oMatcher.VerifyFingerFromFile(FilePath("finger1.img"), m_bMatch))
    Assert.True(m_bMatch)

  End Sub

  <Fact>
  Public Sub VerifyTellsMatchFromNoMatch()

    m_oMatcher.EnrollFingerFromFile(FilePath("finger1.img"))
    ' A differing finger is a result, not an error: the call returns 0 with the match flag False.
    Assert.Equal(0, m_oMatcher.VerifyFingerFromFile(FilePath("finger2.img"), m_bMatch))
    Assert.False(m_bMatch)

  End Sub

  <Fact>
  Public Sub VerifyTemplateLoadsTheTemplateAndKeepsItEnrolled()

    m_oMatcher.EnrollFingerFromFile(FilePath("finger1.img"))
    m_oMatcher.WriteTemplateToFile(FilePath("finger1.tpl"))

    m_oMatcher = NewMatcher()
    ' The image file comes first and the template second; the loaded template then stays enrolled,
    ' so the finger2 verify below returns 0 rather than the not-enrolled error.
    Assert.Equal(0, m_oMatcher.VerifyTemplateFromFile(FilePath("finger1.img"), FilePath("finger1.tpl"), m_bMatch))
    Assert.True(m_bMatch)
    Assert.Equal(0, m_oMatcher.VerifyFingerFromFile(FilePath("finger2.img"), m_bMatch))
    Assert.False(m_bMatch)

  End Sub

  <Fact>
  Public Sub VerifyTemplatesIsNotSupported()

    ' Neither template file exists, yet the expected result is the unsupported message, not a
    ' missing-file one.
    Assert.Equal(1, m_oMatcher.VerifyTemplatesFromFiles(FilePath("finger1.tpl"), FilePath("finger2.tpl"), m_bMatch))
    Assert.Contains("does not support verifying two templates", m_oMatcher.LastError)

  End Sub

  <Fact>
  Public Sub LastErrorIsNotClearedBySuccess()

    m_oMatcher.WriteTemplateToFile(FilePath("finger1.tpl"))
    ' Success leaves the earlier write's error text in place, so LastError means something only
    ' after a non-zero return.
    Assert.Equal(0, m_oMatcher.EnrollFingerFromFile(FilePath("finger1.img")))
    Assert.Equal("Finger must be enrolled before template can be written to file.", m_oMatcher.LastError)

  End Sub

  <Fact>
  Public Sub UnlicensedUnitRefusesAllButInitMatcher()

    Dim sImage As String = FilePath("finger1.img")

    sdCogentFPConverter.iSoftwareLicensed = 0
    m_oMatcher = NewMatcher()

    ' Every call returns 1 with the licence message, even WriteTemplateToFile with no finger
    ' enrolled and LoadTemplateFromFile given an image, so the licence is reported ahead of any
    ' other check.
    For Each oCall As Func(Of Integer) In New Func(Of Integer)() {
        Function() m_oMatcher.EnrollFingerFromFile(sImage),
        Function() m_oMatcher.WriteTemplateToFile(FilePath("finger1.tpl")),
        Function() m_oMatcher.LoadTemplateFromFile(sImage),
        Function() m_oMatcher.VerifyFingerFromFile(sImage, m_bMatch),
        Function() m_oMatcher.VerifyTemplateFromFile(sImage, sImage, m_bMatch),
        Function() m_oMatcher.VerifyTemplatesFromFiles(sImage, sImage, m_bMatch)}
      Assert.Equal(1, oCall())
      Assert.Equal("Cogent fingerprint matching software is not licensed on this unit.", m_oMatcher.LastError)
    Next

  End Sub

  <Fact>
  Public Sub WriteAndVerifyRefuseBeforeEnrolment()

    Assert.Equal(1, m_oMatcher.WriteTemplateToFile(FilePath("finger1.tpl")))
    ' A refused write leaves no file behind.
    Assert.False(IO.File.Exists(FilePath("finger1.tpl")))
    Assert.Equal(1, m_oMatcher.VerifyFingerFromFile(FilePath("finger1.img"), m_bMatch))
    Assert.Equal("Finger must be enrolled before verification takes place.", m_oMatcher.LastError)

  End Sub

  <Fact>
  Public Sub MissingFilesFail()

    m_oMatcher.EnrollFingerFromFile(FilePath("finger1.img"))

    Assert.Equal(1, m_oMatcher.VerifyFingerFromFile(FilePath("none.img"), m_bMatch))
    Assert.StartsWith("Image File does not exist for verify", m_oMatcher.LastError)
    ' With both files missing, the missing image file is the one reported.
    Assert.Equal(1, m_oMatcher.VerifyTemplateFromFile(FilePath("none.img"), FilePath("none.tpl"), m_bMatch))
    Assert.StartsWith("Image File does not exist for verify", m_oMatcher.LastError)
    Assert.Equal(1, m_oMatcher.LoadTemplateFromFile(FilePath("none.tpl")))
    Assert.StartsWith("Template File does not exist to load", m_oMatcher.LastError)
    ' This write is expected to fail, although finger1 was enrolled at the start, after the failed
    ' loads above.
    Assert.Equal(1, m_oMatcher.WriteTemplateToFile(FilePath("finger1.tpl")))
    Assert.Equal(1, m_oMatcher.VerifyTemplateFromFile(FilePath("finger1.img"), FilePath("none.tpl"), m_bMatch))
    Assert.StartsWith("Template File does not exist to load", m_oMatcher.LastError)
    Assert.Equal(1, m_oMatcher.EnrollFingerFromFile(FilePath("none.img")))
    Assert.StartsWith("Image File does not exist for enroll", m_oMatcher.LastError)

  End Sub

  <Fact>
  Public Sub FailedEnrolmentLeavesNoFingerEnrolled()

    m_oMatcher.EnrollFingerFromFile(FilePath("finger1.img"))
    ' The converter reads blank.img as holding no finger; the test expects the earlier finger1
    ' enrolment to be gone as well, as the verify below shows.
    Assert.Equal(1, m_oMatcher.EnrollFingerFromFile(FilePath("blank.img")))
    Assert.StartsWith("Error enrolling image from file", m_oMatcher.LastError)
    Assert.Equal(1, m_oMatcher.VerifyFingerFromFile(FilePath("finger1.img"), m_bMatch))
    Assert.Equal("Finger must be enrolled before verification takes place.", m_oMatcher.LastError)

  End Sub

  <Fact>
  Public Sub PoorVerifyImageFails()

    m_oMatcher.EnrollFingerFromFile(FilePath("finger1.img"))
    ' The same blank image at verify gives return 1 and the quality message rather than a no-match
    ' result.
    Assert.Equal(1, m_oMatcher.VerifyFingerFromFile(FilePath("blank.img"), m_bMatch))
    Assert.Equal("Poor image quality for verify image.", m_oMatcher.LastError)

  End Sub

End Class
