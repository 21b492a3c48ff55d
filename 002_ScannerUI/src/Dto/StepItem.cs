namespace Scanner.UI.Dto
{
    /// <summary>
    /// A step shown in the breadcrumb bar.
    /// </summary>
    public class StepItem
    {
        public string Title { get; set; }

        public bool IsCurrent { get; set; }
    }
}
