Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTileBox
    Inherits DRAVOLIOControlBase

#Region "Creation / Lifecycle Ext"
    ''' <summary>
    ''' Creates and returns a new instance.
    ''' </summary>
    Public Shared Function Create() As DRAVOLIOTileBox
        ' Create and Default return identical instances.
        Return New DRAVOLIOTileBox()
    End Function

    ''' <summary>
    ''' Creates and returns a new instance with default configuration.
    ''' </summary>
    Friend Shared Function [Default]() As DRAVOLIOTileBox
        Return New DRAVOLIOTileBox()
    End Function

    ''' <summary>
    ''' Shows the control.
    ''' </summary>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Public Function Show() As DRAVOLIOTileBox
        Me.Visible = True : Return Me
    End Function

    ''' <summary>
    ''' Hides the control.
    ''' </summary>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Public Function Hide() As DRAVOLIOTileBox
        Me.Visible = False : Return Me
    End Function

    ''' <summary>
    ''' Enables the control.
    ''' </summary>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Public Function Enable() As DRAVOLIOTileBox
        Me.Enabled = True : Return Me
    End Function

    ''' <summary>
    ''' Disables the control.
    ''' </summary>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Public Function Disable() As DRAVOLIOTileBox
        Me.Enabled = False : Return Me
    End Function

    ''' <summary>
    ''' Sets the visible state of the control.
    ''' </summary>
    ''' <param name="value">True to show the control; otherwise false.</param>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Public Function WithVisible(value As Boolean) As DRAVOLIOTileBox
        Me.Visible = value : Return Me
    End Function

    ''' <summary>
    ''' Sets the enabled state of the control.
    ''' </summary>
    ''' <param name="value">True to enable the control; otherwise false.</param>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Public Function WithEnabled(value As Boolean) As DRAVOLIOTileBox
        Me.Enabled = value : Return Me
    End Function

    ''' <summary>
    ''' Attaches an event handler for the <see cref="SelectionChanged"/> event.
    ''' </summary>
    ''' <param name="handler">The event handler to attach.</param>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOTileBox
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        ' The handler is attached directly, so it can be removed later with RemoveHandler on the
        ' same delegate.
        AddHandler Me.SelectionChanged, handler : Return Me
    End Function

    ''' <summary>
    ''' Attaches a simplified event handler for the <see cref="SelectionChanged"/> event.
    ''' </summary>
    ''' <param name="handler">The callback to invoke with this instance.</param>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Friend Function OnSelectionChanged(handler As Action(Of DRAVOLIOTileBox)) As DRAVOLIOTileBox
        ' The callback receives this box, not the sender argument. The wrapping lambda is not kept
        ' anywhere, so RemoveHandler can never detach it.
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler Me.SelectionChanged, Sub(sender, e)
                                            handler(Me)
                                        End Sub
        Return Me
    End Function

    ''' <summary>
    ''' Attaches an event handler for the <see cref="ItemClicked"/> event.
    ''' </summary>
    ''' <param name="handler">The event handler to attach.</param>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Friend Function OnItemClicked(handler As EventHandler(Of DRAVOLIOTileBox.DRAVOLIOTileClickedEventArgs)) As DRAVOLIOTileBox
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler Me.ItemClicked, handler : Return Me
    End Function

    ''' <summary>
    ''' Attaches a simplified event handler for the <see cref="ItemClicked"/> event.
    ''' </summary>
    ''' <param name="handler">The callback to invoke with the clicked index.</param>
    ''' <returns>The same <see cref="DRAVOLIOTileBox"/> instance.</returns>
    Friend Function OnItemClicked(handler As Action(Of Integer)) As DRAVOLIOTileBox
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        ' Events with null args are skipped, so the callback always gets a real index.
        AddHandler Me.ItemClicked, Sub(sender, e)
                                       If e IsNot Nothing Then
                                           handler(e.Index)
                                       End If
                                   End Sub
        Return Me
    End Function

#End Region

End Class
End Namespace
