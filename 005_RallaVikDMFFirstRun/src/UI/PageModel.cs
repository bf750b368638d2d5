/*
 * Base for wizard pages that holds the shared ExperienceViewModel. Errors are shown on ErrorPage,
 * which needs the navigation frame set up first.
 */
namespace RallaVik.DMF.FirstRun.UI
{
    using System;
    using Pages;

    public class PageModel : ModelBase
    {
        public ExperienceViewModel Experience { get; }

        public PageModel(ExperienceViewModel experience)
        {
            Experience = experience;
        }

        protected void NavigateToErrorPage(Exception ex)
        {
            Experience.NavigationService.Navigate(new ErrorPage(Experience, ex));
        }
    }
}
