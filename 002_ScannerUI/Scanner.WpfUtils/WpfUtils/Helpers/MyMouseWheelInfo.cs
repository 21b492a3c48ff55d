namespace WpfUtils.Helpers
{
    /// <summary>
    /// What a mouse-wheel command receives: Delta is positive when the wheel turns away from the user.
    /// </summary>
    public class MyMouseWheelInfo
    {
        public MyMouseWheelInfo(int delta)
        {
            Delta = delta;
        }

        public int Delta { get; }
    }
}
