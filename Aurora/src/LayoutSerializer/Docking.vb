Imports System.Windows
Imports System.Xml.Serialization
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls

Namespace LayoutSerializer
    ''' <summary>
    ''' Root element of the stored docking layout. It mirrors the top-level split containers of a
    ''' RadDocking.
    ''' </summary>
    <XmlRoot("RadDocking")>
    Public Class Docking

#Region "PROPERTIES"
        <XmlArrayItem("RadSplitContainer")>
        Public Property SplitContainers As SplitContainer()

#End Region

#Region "METHODS"

        ''' <summary>
        ''' Static constructor that allows a Docking to be created from an existing RadDocking.
        ''' </summary>
        ''' <param name="existingRadDocking">The RadDocking used to create the Docking.</param>
        ''' <returns>A new Docking.</returns>
        Public Shared Function CreateFromRadDocking(existingRadDocking As RadDocking) As Docking

            Dim returnDocking = New Docking()
            Dim radSplitContainers = existingRadDocking.SplitContainers

            'Cycle through SplitContainers
            ' Remove any RadPaneGroups with no RadPanes to prevent issues with loading a saved layout.
            For Each radSplitContainer In radSplitContainers
                ' This changes the live RadDocking before anything is read from it. Pane groups
                ' with no panes are detached from the window itself, not only left out of the XML.
                PruneEmptyContainers(radSplitContainer) 'Recursive method added to prevent loading issues with saved layouts.
            Next


            Dim index As Integer = 0
            For splitContainerIndex As Integer = 0 To radSplitContainers.Count - 1

                Dim newSplitContainer = SplitContainer.CreateFromRadSplitContainer(radSplitContainers(splitContainerIndex))

                'Ensure each SplitContainer we store has a valid SerializationTag to prevent spurious additional SplitContainers when loading a saved layout.
                If String.Equals(newSplitContainer.SerializationTag, "WidgetContainer") OrElse newSplitContainer.Items IsNot Nothing AndAlso newSplitContainer.Items.Length > 0 Then
                    ' The array grows by one for each kept container. If nothing is kept,
                    ' SplitContainers stays Nothing and PopulateRadDocking leaves the docking as
                    ' it is.
                    ReDim Preserve returnDocking.SplitContainers(index)
                    returnDocking.SplitContainers(index) = newSplitContainer
                    index += 1
                End If
            Next

            Return returnDocking

        End Function


        ''' <summary>
        ''' Late-bound on Object, so item must expose Items. Returns how many children remain after
        ''' pruning; zero marks the item as empty. Only RadPaneGroups are removed; an empty
        ''' RadSplitContainer stays in the tree, and the Items checks during serialization leave it
        ''' out of the XML.
        ''' </summary>
        Private Shared Function PruneEmptyContainers(item As Object) As Integer
            Dim removeList As New List(Of Object)()
            For Each splitItem In item.Items
                If (TypeOf splitItem Is RadSplitContainer OrElse TypeOf splitItem Is RadPaneGroup) AndAlso PruneEmptyContainers(splitItem) = 0 Then 'More recursing
                    removeList.Add(splitItem)
                End If
            Next

            For Each item In removeList
                If TypeOf item Is RadPaneGroup Then
                    DirectCast(item, RadPaneGroup).RemoveFromParent()
                End If
            Next
            Return item.Items.Count
        End Function


        ''' <summary>
        ''' Populates a RadDocking with all the LoadedDockItems, regardless of type.
        ''' </summary>
        ''' <param name="existingRadDocking">The RadDocking to populate.</param>
        Public Sub PopulateRadDocking(existingRadDocking As RadDocking)

            If SplitContainers IsNot Nothing Then
                Dim loadedRadSplitContainers = New List(Of Object)()
                Try
                    For Each storedSplitContainer In SplitContainers
                        ' Every container is built before the current items are cleared. A stored
                        ' layout that fails to build is caught here and the window keeps its
                        ' existing panels.
                        loadedRadSplitContainers.Add(storedSplitContainer.GetRadSplitContainer())
                    Next
                    existingRadDocking.Items.Clear()

                    For Each item In loadedRadSplitContainers
                        existingRadDocking.Items.Add(item)
                    Next
                Catch ex As Exception
                    ' Any failure is swallowed after this message. The layout may be partly
                    ' applied if adding items throws.
                    System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("InvalidStatusLayoutMessage", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End Try
            End If
        End Sub
#End Region

    End Class
End Namespace
