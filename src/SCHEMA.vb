''' <summary>
''' Holds two shared collections, initially empty, that any code in the program can reach.
''' </summary>
Module SCHEMA

    Public KimNerde As New Hashtable
    Public KimIcerik As New ArrayList

End Module
