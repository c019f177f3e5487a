' Stand-in for the base class of matcher plug-ins that belongs to the host program, which is not
' here. The matcher calls none of its members, so it holds none.

Option Strict On
Option Explicit On

Namespace MUGPDAIFFPMatcher

  Public Class clsIFFPMatcher
  End Class

End Namespace
