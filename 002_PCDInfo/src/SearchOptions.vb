''' <summary>
''' Holds, for each of three lookup kinds (recall alignment, load probe, subroutine), whether the
''' current directory and the user directory are searched, and whether the current directory is
''' searched before the user directory.
''' </summary>
Public Class SearchOptions
   Public Property RecallAlignment_SearchesInCurrentDirectory As Boolean
   Public Property RecallAlignment_SearchesInUserDirectory As Boolean
   Public Property RecallAlignment_SearchesInCurrentDirectoryFirst As Boolean

   Public Property LoadProbe_SearchesInCurrentDirectory As Boolean
   Public Property LoadProbe_SearchesInUserDirectory As Boolean
   Public Property LoadProbe_SearchesInCurrentDirectoryFirst As Boolean

   Public Property Subroutine_SearchesInCurrentDirectory As Boolean
   Public Property Subroutine_SearchesInUserDirectory As Boolean
   Public Property Subroutine_SearchesInCurrentDirectoryFirst As Boolean
End Class
