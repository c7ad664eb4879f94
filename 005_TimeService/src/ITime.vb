Namespace TimeLib
  ''' <summary>
  ''' The Time remoting object as remote callers see it.
  ''' </summary>
  Public Interface ITime
    Sub Update()
    Function CurrentTime() As Date
  End Interface
End Namespace
