' Internal contract whose single method returns an Assembly presented as the caller.
Namespace Licensing.Win
 Friend Interface ICallingAssemblyProvider
  Function GetCallingAssembly() As System.Reflection.Assembly
 End Interface
End Namespace
