namespace Scanner.UI
{
    /// <summary>
    /// Names of the regions of the main window and of the step views.
    /// </summary>
    public static class Regions
    {
        public const string StepRegion = nameof(StepRegion);

        public const string HeaderRegion = nameof(HeaderRegion);

        public const string BreadcrumbRegion = nameof(BreadcrumbRegion);

        public const string ControlButtonsRegion = nameof(ControlButtonsRegion);

        public const string FilterRegion = nameof(FilterRegion);

        public const string TestViewInfoBlock = nameof(TestViewInfoBlock);
    }
}
