using System.Drawing;

namespace Scanner.Engine.Core
{
    public static class ScanConstants
    {
        /// <summary>
        /// The smallest thumbnail size.
        /// </summary>
        public static Size PreviewSize { get; } = new Size(150, 212);

        /// <summary>
        /// The largest thumbnail size.
        /// </summary>
        public static Size MaxPreviewSize { get; } = new Size(600, 848);

        /// <summary>
        /// Set when the application shuts down without the usual checks.
        /// </summary>
        public static bool ForceShutdown { get; set; }
    }
}
