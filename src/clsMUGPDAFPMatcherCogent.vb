' Adapts a fingerprint converter object to the clsIFFPMatcher interface, so that enrollment,
' template file input and output, and verification go through one shared converter instance. Each
' public operation returns 0 on success and 1 on failure, leaving a message in m_sLastError that
' LastError reports. Every public operation except InitMatcher first checks the converter's
' licence flag. Enrolling from an image, or loading a template file, fills a single in-memory
' template and sets the enrolled flag. Writing or verifying against that template requires one of
' those calls to have succeeded first.
Option Strict On
Option Explicit On

Imports MUGPDAIFFPMatcher
Imports DSVII_CogentFPConverterWrapper

Public Class clsMUGPDAFPMatcherCogent
  Inherits clsIFFPMatcher

#Region "GLOBAL VARIABLES"

  ''' <summary>
  ''' Holds the most recent failure message; success never clears it, so it is only meaningful after
  ''' a nonzero return.
  ''' </summary>
  Private m_sLastError As String
  Private m_oCogentFPConverter As sdCogentFPConverter
  ''' <summary>
  ''' The current template bytes, from enrollment or a loaded file; only valid while
  ''' m_bFingerEnrolled is True.
  ''' </summary>
  Private m_oFPTemplate() As Byte
  Private m_bFingerEnrolled As Boolean

#End Region

#Region "INITIALISE AND TERMINATE"

  Public Sub New()

    ' One converter per matcher instance, reused by every call, so enrollment results read back in
    ' MakeTemplate come from this same object.
    m_oCogentFPConverter = New sdCogentFPConverter
    m_bFingerEnrolled = False

  End Sub

#End Region

#Region "ACCESSORS"

  ''' <summary>
  ''' Reports the message left by the last failing call; callers should read it only after a return
  ''' of 1.
  ''' </summary>
  Public Function LastError() As String
  
    LastError = m_sLastError
  
  End Function

#End Region

#Region "PUBLIC FUNCTIONS"

  ''' <summary>
  ''' Does no setup or licence check and always reports success.
  ''' </summary>
  Public Function InitMatcher() As Integer
  
    InitMatcher = 0
    
  End Function

  Public Function EnrollFingerFromFile(ByVal sFileName As String) As Integer
  
    EnrollFingerFromFile = 1
  
    On Error GoTo ErrLabel

    If IsSoftwareLicensed = False Then Exit Function

    ' Cleared before enrolling so a failed attempt cannot leave an older template marked usable.
    m_bFingerEnrolled = False

    If MakeTemplate(sFileName, m_oFPTemplate) <> 0 Then Exit Function

    m_bFingerEnrolled = True
      
    EnrollFingerFromFile = 0
  
    Exit Function
    
ErrLabel:

    m_sLastError = "Error (clsMUGPDACogent.EnrollFingerFromFile): " & CStr(Err.Number) & " - " & Err.Description

  End Function

  Public Function LoadTemplateFromFile(ByVal sFileName As String) As Integer

    Dim oFile As IO.FileStream
  
    LoadTemplateFromFile = 1
  
    On Error GoTo ErrLabel

    If IsSoftwareLicensed = False Then Exit Function

    ' A failed load also discards any earlier enrollment, because the flag is only set again after
    ' the bytes are read.
    m_bFingerEnrolled = False

    If IO.File.Exists(sFileName) = False Then
      m_sLastError = "Template File does not exist to load - " & sFileName & "."
      Exit Function
    End If

    oFile = IO.File.OpenRead(sFileName)

    ' A VB array bound is the last index, so a 512-byte file gives ReDim (511), which is 512
    ' elements.
    ReDim m_oFPTemplate(CInt(oFile.Length - 1))

    oFile.Read(m_oFPTemplate, 0, CInt(oFile.Length))
    oFile.Close()

    m_bFingerEnrolled = True

    LoadTemplateFromFile = 0

    Exit Function

ErrLabel:

    ' oFile is still Nothing if the failure happened before OpenRead, so it is only closed when it
    ' was opened.
    If Not oFile Is Nothing Then oFile.Close()

    m_sLastError = "Error (clsMUGPDACogent.LoadTemplateFromFile): " & CStr(Err.Number) & " - " & Err.Description

  End Function

  Public Function WriteTemplateToFile(ByVal sFileName As String) As Integer

    Dim oFile As IO.FileStream
  
    WriteTemplateToFile = 1

    On Error GoTo ErrLabel

    If IsSoftwareLicensed = False Then Exit Function

    If m_bFingerEnrolled = False Then
      m_sLastError = "Finger must be enrolled before template can be written to file."
      Exit Function
    End If
    
    ' Any existing file is removed first, so the new template replaces it rather than merging with
    ' it.
    If IO.File.Exists(sFileName) Then IO.File.Delete(sFileName)

    oFile = IO.File.Create(sFileName)
    oFile.Write(m_oFPTemplate, 0, m_oFPTemplate.Length)
    oFile.Close()

    WriteTemplateToFile = 0

    Exit Function

ErrLabel:

    If Not oFile Is Nothing Then oFile.Close()

    m_sLastError = "Error (clsMUGPDACogent.WriteTemplateToFile): " & CStr(Err.Number) & " - " & Err.Description

  End Function

  Public Function VerifyFingerFromFile(ByVal sFileName As String, ByRef bMatch As Boolean) As Integer

    Dim iReturnCode As Integer
  
    VerifyFingerFromFile = 1
  
    On Error GoTo ErrLabel

    If IsSoftwareLicensed = False Then Exit Function

    If m_bFingerEnrolled = False Then
      m_sLastError = "Finger must be enrolled before verification takes place."
      Exit Function
    End If

    If IO.File.Exists(sFileName) = False Then
      m_sLastError = "Image File does not exist for verify - " & sFileName & "."
      Exit Function
    End If
    
    ' The converter return codes map as follows: 2 is a match, 3 is no match, 4 is a poor-quality
    ' image, and anything else is a failure that leaves bMatch unchanged.
    iReturnCode = m_oCogentFPConverter.VerifyFpImageFromFile(sFileName, m_oFPTemplate)
    
    If iReturnCode = 2 Then
      bMatch = True
    ElseIf iReturnCode = 3 Then
      bMatch = False
    ElseIf iReturnCode = 4 Then
      m_sLastError = "Poor image quality for verify image."
      Exit Function
    Else
      m_sLastError = "Error verifying fingerprint (" & iReturnCode.ToString & ")."
      Exit Function
    End If

    VerifyFingerFromFile = 0

    Exit Function

ErrLabel:

    m_sLastError = "Error (clsMUGPDACogent.VerifyFingerFromFile): " & CStr(Err.Number) & " - " & Err.Description

  End Function

  Public Function VerifyTemplateFromFile(ByVal sFileName As String, _
                                         ByVal sTemplateFileName As String, _
                                         ByRef bMatch As Boolean) As Integer
                                         
    Dim iReturnCode As Integer
  
    VerifyTemplateFromFile = 1
  
    On Error GoTo ErrLabel

    If IsSoftwareLicensed = False Then Exit Function

    If IO.File.Exists(sFileName) = False Then
      m_sLastError = "Image File does not exist for verify - " & sFileName & "."
      Exit Function
    End If

    ' Loading replaces the enrolled template with the file's contents, so later calls such as
    ' VerifyFingerFromFile compare against this loaded template.
    iReturnCode = LoadTemplateFromFile(sTemplateFileName)

    If iReturnCode <> 0 Then Exit Function

    iReturnCode = m_oCogentFPConverter.VerifyFpImageFromFile(sFileName, m_oFPTemplate)

    If iReturnCode = 2 Then
      bMatch = True
    ElseIf iReturnCode = 3 Then
      bMatch = False
    ElseIf iReturnCode = 4 Then
      m_sLastError = "Poor image quality for verify image."
      Exit Function
    Else
      m_sLastError = "Error verifying fingerprint (" & iReturnCode.ToString & ")."
      Exit Function
    End If

    VerifyTemplateFromFile = 0

    Exit Function

ErrLabel:

    m_sLastError = "Error (clsMUGPDACogent.VerifyTemplateFromFile): " & CStr(Err.Number) & " - " & Err.Description

  End Function

  Public Function VerifyTemplatesFromFiles(ByVal sFileName1 As String, _
                                           ByVal sFileName2 As String, _
                                           ByRef bMatch As Boolean) As Integer

    ' Always returns 1; the unsupported message is only set when the licence check passes,
    ' otherwise the licence message remains.
    VerifyTemplatesFromFiles = 1
  
    If IsSoftwareLicensed = False Then Exit Function

    m_sLastError = "Error (clsMUGPDACogent.VerifyTemplatesFromFiles): Cogent FP matcher does not support verifying two templates from file."
                                            
  End Function

#End Region

#Region "PRIVATE FUNCTIONS"

  Private Function IsSoftwareLicensed() As Boolean

    IsSoftwareLicensed = False
    
    ' The licence is treated as present only when the converter property equals exactly 1.
    If m_oCogentFPConverter.SoftwareLicensed = 1 Then
      IsSoftwareLicensed = True
    Else
      m_sLastError = "Cogent fingerprint matching software is not licensed on this unit."
      Exit Function
    End If
    
  End Function
  
  Private Function MakeTemplate(ByVal sFileName As String, _
                                ByRef oFPTemplate() As Byte) As Integer
  
    Dim iCount As Integer
    
    Dim iReturnCode As Integer

    MakeTemplate = 1

    On Error GoTo ErrLabel

    If IO.File.Exists(sFileName) = False Then
      m_sLastError = "Image File does not exist for enroll - " & sFileName & "."
      Exit Function
    End If

    iCount = 1

    iReturnCode = 2
  
    ' Loops while the converter returns 2 or 10002, and stops on 3, which is the only code that
    ' proceeds to read the template.
    Do Until iReturnCode <> 2 And iReturnCode <> 10002
    
      iReturnCode = m_oCogentFPConverter.EnrollImageFromFile(sFileName)

      ' Any code other than 2, 10002 or 3 aborts the enrollment immediately.
      If iReturnCode <> 2 And _
         iReturnCode <> 10002 And _
         iReturnCode <> 3 Then
        m_sLastError = "Error enrolling image from file (" & sFileName & ")."
        Exit Function
      End If
  
      ' iCount starts at 1, so the 11th call that still returns 2 or 10002 has iCount 11 and
      ' fails; at most 11 calls are made.
      If iCount > 10 And iReturnCode <> 3 Then
        m_sLastError = "Error enrolling image from file (" & sFileName & ")."
        Exit Function
      End If
      
      iCount = iCount + 1
      
    Loop

    ' The converter's template property is converted to a byte array and returned through the
    ' ByRef argument into the caller's field.
    oFPTemplate = CType(m_oCogentFPConverter.EnrollmentFpMinutiaTemplate, Byte())
    
    MakeTemplate = 0

    Exit Function

ErrLabel:

    m_sLastError = "Error (clsMUGPDACogent.MakeTemplate): " & CStr(Err.Number) & " - " & Err.Description
  
  End Function

#End Region

End Class
