''' <summary>
''' Helpers for building DirectShow filter graphs.
''' </summary>
Public NotInheritable Class GraphTools
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Finds the filter registered in category under friendlyName, creates it, adds it to graph
    ''' under that name and returns it. Returns Nothing when no such filter is registered or it
    ''' cannot be created or added. DirectShow registers each filter of a category under the
    ''' category's CLSID key, Instance subkey, with its FriendlyName and CLSID values.
    ''' </summary>
    Public Shared Function AddFilterByName(ByVal graph As DirectShowLib.IGraphBuilder, ByVal category As Guid, ByVal friendlyName As String) As DirectShowLib.IBaseFilter
        If graph Is Nothing Then Throw New ArgumentNullException(NameOf(graph))
        Using instances As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" & category.ToString("B") & "\Instance")
            If instances Is Nothing Then Return Nothing
            For Each instanceName As String In instances.GetSubKeyNames()
                Using instance As Microsoft.Win32.RegistryKey = instances.OpenSubKey(instanceName)
                    If instance Is Nothing Then Continue For
                    If Not String.Equals(TryCast(instance.GetValue("FriendlyName"), String), friendlyName, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim clsid As Guid
                    If Not Guid.TryParse(If(TryCast(instance.GetValue("CLSID"), String), instanceName), clsid) Then Continue For
                    Dim filterType As Type = Type.GetTypeFromCLSID(clsid)
                    If filterType Is Nothing Then Return Nothing
                    Dim created As Object = Activator.CreateInstance(filterType)
                    Dim filter As DirectShowLib.IBaseFilter = TryCast(created, DirectShowLib.IBaseFilter)
                    If filter Is Nothing OrElse graph.AddFilter(filter, friendlyName) < 0 Then
                        If created IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(created) Then Runtime.InteropServices.Marshal.ReleaseComObject(created)
                        Return Nothing
                    End If
                    Return filter
                End Using
            Next
        End Using
        Return Nothing
    End Function
End Class
