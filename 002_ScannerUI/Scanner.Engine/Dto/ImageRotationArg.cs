/*
 * Names a scan image and its rotation before it is turned.
 */
using System;

namespace Scanner.Engine.Dto
{
    public class ImageRotationArg
    {
        public Guid ImageId { get; set; }

        public int CurrentRotation { get; set; }
    }
}
