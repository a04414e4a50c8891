' Internal contract whose single method returns runtime support information as a string.
Namespace Licensing.Win
 Friend Interface IRuntimeSupportProvider
  Function GetRuntimeSupportInfo() As String
 End Interface
End Namespace
