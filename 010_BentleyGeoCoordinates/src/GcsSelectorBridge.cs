/*
 * Shows a modal coordinate-system picker, seeded from an optional native pointer, and returns the
 * picked system's native pointer, or null if nothing is picked.
 */
using System;
using System.Windows.Forms;
using Bentley.GeoCoordinates;

internal static class GcsSelectorBridge
{
    internal static unsafe BaseGCS* SelectGeoCoordinateSystem(BaseGCS* initialGCS, char* dialogTitle, char* favoritesFileList)
    {
        BaseGeoCoordinateSystem initialSystem = initialGCS != null ? new BaseGeoCoordinateSystem(initialGCS) : null;
        BaseSelectorForm selectorForm = new BaseSelectorForm(new string(dialogTitle), initialSystem, new string(favoritesFileList));

        DialogResult result = selectorForm.ShowDialog();
        // Favorites are saved whatever the dialog result was, and before the form is disposed.
        selectorForm.SaveFavorites();
        BaseGeoCoordinateSystem selectedSystem = selectorForm.SelectedGCS;
        ((IDisposable)selectorForm).Dispose();

        // Stays zero, which becomes a null pointer, unless OK was pressed with a system selected.
        IntPtr selectedPeer = IntPtr.Zero;
        if (result == DialogResult.OK && selectedSystem != null)
        {
            selectedPeer = selectedSystem.Peer;
        }
        return (BaseGCS*)selectedPeer.ToPointer();
    }
}
