using System.Collections.Generic;
using Scanner.UI.Dto;

namespace Scanner.UI.Base
{
    /// <summary>
    /// The wizard's steps, their order and the navigation of the step region.
    /// </summary>
    public interface IWizardStepBuilder
    {
        void Build();

        /// <summary>
        /// Shows the first step.
        /// </summary>
        StepBaseViewModel GetStartup();

        List<StepItem> GetBreadcrumbItems();

        /// <summary>
        /// Leaves the step and shows the named one.
        /// </summary>
        void MoveTo(StepBaseViewModel from, string stepName);

        /// <summary>
        /// The step that Next leads to, or null.
        /// </summary>
        string GetNext(StepBaseViewModel step);

        /// <summary>
        /// The step that Back leads to, or null.
        /// </summary>
        string GetPrevious(StepBaseViewModel step);
    }
}
