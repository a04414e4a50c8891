' Internal enumeration of eight ordered levels, Level0 through Level7, with default values zero to
' seven.
Namespace Licensing.Win
 Friend Enum SizeLevel
  Level0
  Level1
  Level2
  Level3
  Level4
  Level5
  Level6
  Level7
 End Enum
End Namespace
