' Settings contract: a string-to-string dictionary that can be stamped, saved and read back.
Imports System.Collections.Generic

Public Interface ISettings
    Function GetDictionary() As Dictionary(Of String, String)
    Sub StampDictionary(ByVal dic As Dictionary(Of String, String))
    Sub StampDictionary()
    Sub Save()
    Sub Read()
End Interface
