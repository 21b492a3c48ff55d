/*
 * Feeds the header control. It keeps an injected resource object and, on each navigation, copies
 * the "step" and "examinfo" parameters into bindable properties. Because IsNavigationTarget always
 * returns true, the same instance serves every navigation.
 */
using System.Windows;
using Prism.Regions;
using Scanner.UI.Base;
using UI.Helpers;
using Scanner.WpfUtils.Resources;
using Scanner.UI.Core;

namespace Scanner.UI.Controls.ViewModels
{
    public class HeaderViewModel : PropertyChangedNotification, INavigationAware
    {
        public HeaderView Resource
        {
            get => GetValue(() => Resource);
            set => SetValue(() => Resource, value);
        }

        public ExamInfo ExamInfo
        {
            get => GetValue(() => ExamInfo);
            set => SetValue(() => ExamInfo, value);
        }

        public StepBaseViewModel CurrentStep
        {
            get => GetValue(() => CurrentStep);
            set => SetValue(() => CurrentStep, value);
        }

        public HeaderViewModel(HeaderView resource)
        {
            Resource = resource;
        }

        public void OnNavigatedTo(NavigationContext navigationContext)
        {
            // Both values are overwritten on every navigation, so an absent parameter becomes null
            // instead of keeping the previous step or exam.
            CurrentStep = navigationContext.Parameters.GetValue<StepBaseViewModel>("step");
            ExamInfo = navigationContext.Parameters.GetValue<ExamInfo>("examinfo");
        }

        public bool IsNavigationTarget(NavigationContext navigationContext)
        {
            return true;
        }

        public void OnNavigatedFrom(NavigationContext navigationContext)
        {
        }
    }
}
