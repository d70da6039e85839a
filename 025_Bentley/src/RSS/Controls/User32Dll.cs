namespace Bentley.RSS.Controls
{
    /// <summary>Contains constants for the user32.dll, which is needed in handling focus issues.</summary>
    public sealed class User32Dll
    {
        /// <summary>Use this for the procModel.Result variable.</summary>
        public const int MA_ACTIVATE = 1;

        /// <summary>An additional value that may be returned from Windows Vista onward.</summary>
        public const int MA_ACTIVATEANDEAT = 2;

        /// <summary>The windows message to listen to for mouse events.</summary>
        public const int WM_MOUSEACTIVATE = 0x21;
    }
}
