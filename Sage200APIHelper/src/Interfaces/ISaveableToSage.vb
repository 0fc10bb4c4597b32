' Declares one Save member that reports its result as a Boolean.
Namespace Interfaces

Public Interface ISaveableToSage

    Function Save() As Boolean

End Interface
End Namespace
