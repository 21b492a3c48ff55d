/*
 * Holds the wizard step passed as the "step" navigation parameter so the control buttons can bind
 * to it; since IsNavigationTarget returns true, Prism reuses the same instance on every
 * navigation.
 */
using Prism.Regions;
using Scanner.UI.Base;
using System.Windows;
using UI.Helpers;

namespace Scanner.UI.Controls.ViewModels
{
    public class ControlButtonsViewModel : PropertyChangedNotification, INavigationAware
    {
        public Visibility Visibility
        {
            get => GetValue(() => Visibility);
            set => SetValue(() => Visibility, value);
        }

        public StepBaseViewModel CurrentStep
        {
            get => GetValue(() => CurrentStep);
            set => SetValue(() => CurrentStep, value);
        }

        public void OnNavigatedTo(NavigationContext navigationContext)
        {
            // If the parameter is absent, Prism returns null here, and that clears CurrentStep.
            var step = navigationContext.Parameters.GetValue<StepBaseViewModel>("step");
            
            CurrentStep = step;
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
