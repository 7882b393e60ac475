Namespace Core
    Public Module CommonModule
        ' Each part of an assembly version (major.minor.build.revision) is at most 65535, so five
        ' decimal digits per part keep the parts apart and the numbers compare like the versions.
        Private Const PartFactor As Long = 100000

        ''' <summary>
        ''' The version of the assembly that holds T as one number: 1.2.3.4 gives
        ''' 1000020000300004. GetVersion turns it back into "1.2.3.4".
        ''' </summary>
        Public Function GetVersionNumber(Of T)() As Long
            Dim v As Version = GetType(T).Assembly.GetName().Version
            Return ((CLng(v.Major) * PartFactor + Math.Max(v.Minor, 0)) * PartFactor + Math.Max(v.Build, 0)) * PartFactor + Math.Max(v.Revision, 0)
        End Function

        ''' <summary>
        ''' The text form "major.minor.build.revision" of a number made by GetVersionNumber.
        ''' </summary>
        Public Function GetVersion(VersionNumber As Long) As String
            Dim revision = VersionNumber Mod PartFactor
            Dim build = (VersionNumber \ PartFactor) Mod PartFactor
            Dim minor = (VersionNumber \ (PartFactor * PartFactor)) Mod PartFactor
            Dim major = VersionNumber \ (PartFactor * PartFactor * PartFactor)
            Return $"{major}.{minor}.{build}.{revision}"
        End Function
    End Module
End Namespace
