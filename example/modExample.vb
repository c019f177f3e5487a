Option Strict On
Option Explicit On

''' <summary>
''' Does the host program's part: creates the matcher, calls InitMatcher, then, in order, each
''' function named on the command line with the files that follow its name.
''' </summary>
Module modExample

  ''' <summary>
  ''' Reads the arguments as a function name followed by its file, or by two files for
  ''' verifytemplate and verifytemplates; for example "enroll a.img verify b.img" runs
  ''' EnrollFingerFromFile on a.img, then VerifyFingerFromFile on b.img, against the same matcher.
  ''' </summary>
  Sub Main(ByVal sArgs() As String)

    Dim oMatcher As clsMUGPDAFPMatcherCogent
    Dim iArg As Integer
    Dim iReturnCode As Integer
    Dim bMatch As Boolean
    Dim bGivesMatch As Boolean
    Dim sFunction As String

    oMatcher = New clsMUGPDAFPMatcherCogent

    ' The code InitMatcher returns is only printed; the loop below runs whatever that code is.
    Console.WriteLine("InitMatcher: " & oMatcher.InitMatcher().ToString)

    iArg = 0

    Do While iArg < sArgs.Length

      ' Reset on each pass so only the three verify cases print the match flag.
      bGivesMatch = True

      Select Case sArgs(iArg)
        Case "enroll"
          sFunction = "EnrollFingerFromFile"
          bGivesMatch = False
          ' Each name needs at least one argument after it; reading sArgs(iArg + 1) past the end
          ' of the array throws IndexOutOfRangeException.
          iReturnCode = oMatcher.EnrollFingerFromFile(sArgs(iArg + 1))
        Case "write"
          sFunction = "WriteTemplateToFile"
          bGivesMatch = False
          iReturnCode = oMatcher.WriteTemplateToFile(sArgs(iArg + 1))
        Case "load"
          sFunction = "LoadTemplateFromFile"
          bGivesMatch = False
          iReturnCode = oMatcher.LoadTemplateFromFile(sArgs(iArg + 1))
        Case "verify"
          sFunction = "VerifyFingerFromFile"
          iReturnCode = oMatcher.VerifyFingerFromFile(sArgs(iArg + 1), bMatch)
        Case "verifytemplate"
          sFunction = "VerifyTemplateFromFile"
          iReturnCode = oMatcher.VerifyTemplateFromFile(sArgs(iArg + 1), sArgs(iArg + 2), bMatch)
          ' With the step of 2 below, this skips the name and both files, for example moving from
          ' 0 to 3.
          iArg = iArg + 1
        Case "verifytemplates"
          sFunction = "VerifyTemplatesFromFiles"
          iReturnCode = oMatcher.VerifyTemplatesFromFiles(sArgs(iArg + 1), sArgs(iArg + 2), bMatch)
          iArg = iArg + 1
        Case Else
          Console.WriteLine("Unknown function - " & sArgs(iArg) & ".")
          ' Calls already made stay done; the arguments after the unknown name are not run.
          Exit Sub
      End Select

      If iReturnCode <> 0 Then
        Console.WriteLine(sFunction & ": " & iReturnCode.ToString & " - " & oMatcher.LastError)
      ElseIf bGivesMatch Then
        Console.WriteLine(sFunction & ": " & iReturnCode.ToString & ", match " & bMatch.ToString)
      Else
        Console.WriteLine(sFunction & ": " & iReturnCode.ToString)
      End If

      iArg = iArg + 2

    Loop

  End Sub

End Module
