Imports System.IO

''' <summary>
''' Settings for an npm build: a source directory and a target directory.
''' </summary>
Public Interface INpmBuildAction
    Property Directory As DirectoryInfo
    Property Target As DirectoryInfo
End Interface
