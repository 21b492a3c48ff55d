namespace Scanner.Engine.Dto
{
    /// <summary>
    /// The rotated image and its new rotation.
    /// </summary>
    public class RotationResult
    {
        public byte[] Image { get; set; }

        public int CurrentRotation { get; set; }
    }
}
