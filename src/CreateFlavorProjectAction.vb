' Deploy action that builds a separate Visual Studio project for a flavor release. It loads the
' release's project file and rewrites its assembly name, package id, product, description and icon
' elements. It then saves the result as a .vbproj named after the release in the current project's
' directory. CreateProject finally switches the release to the new project.
Imports System.IO
Imports Sydadex.Common
Imports Sydadex.Sql

Public Class CreateFlavorProjectAction : Inherits DeployAction
    Public Property Release As ReleaseProjectAction

    Public Sub New(ByVal action As ReleaseProjectAction)
        Me.Release = action
        ' Only flavor releases are accepted; any other release fails at construction.
        If Not Release.IsFlavor Then Throw New NotExpectedException
    End Sub

    Public Sub CreateProject()
        ' Any earlier flavor project file is removed first, then replaced with the rewritten XML
        ' before the release is pointed at it.
        ProjectFile.DeleteIfExists
        ProjectFile.WriteText(ProjectXml.ToString)
        Release.Project = New VisualStudioProject(ProjectFile)
    End Sub

    ''' <summary>
    ''' Nothing happens at deploy time; the project is produced through CreateProject.
    ''' </summary>
    Protected Overrides Sub InvokeDeploy(ByVal engine As EngineContext)
    End Sub
    Public ReadOnly Property ProjectFile As FileInfo
        Get
            Return Release.Project.Directory.Combine($"{Release.Name}.vbproj".NoTranslate)
        End Get
    End Property

    Public ReadOnly Property ProjectXml As XDocument
        Get
            Dim doc = Release.ProjectFile.ToXDocument
            doc.GetDescendant("AssemblyName").Value = Release.Name
            doc.GetDescendant("PackageId").Value = Release.Name
            doc.GetDescendant("Product").Value = Release.Description
            doc.GetDescendant("Description").Value = Release.Description
            doc.GetDescendant("ApplicationIcon").Value = "Resources\sydadex_viewer.ico"
            Return doc
        End Get
    End Property

    Public Overrides ReadOnly Property ShortDescription As String
        Get
            Return String.Format(Language.Literals.CreateProjectParameter, ProjectFile.Name)
        End Get
    End Property

    Public Sub DeleteProjectFile(ByVal engine As EngineContext)
        ProjectFile.Delete
    End Sub

End Class
