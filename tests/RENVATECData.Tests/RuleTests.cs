/*
 * Checks three rules of the data and application layer: a workflow's status derived from its
 * current step's target date, the fallback to English for an unknown language, and the URL and JS
 * string helpers used with the web client.
 */
using System;
using System.Threading;
using RENVATEC;
using RENVATEC.Data;
using Xunit;

namespace RENVATECData.Tests
{
    public class RuleTests
    {
        /// <summary>
        /// With days -1 the step's target date lies one day in the past, so the workflow is
        /// Overdue; with 1 it lies one day ahead, so it stays InProgress.
        /// </summary>
        [Theory]
        [InlineData(-1, WorkflowStatus.Overdue)]
        [InlineData(1, WorkflowStatus.InProgress)]
        public void AWorkflowAtAReadyStepIsInProgressUntilItsTargetDate(int days, WorkflowStatus expected)
        {
            // The server's ready code RS and the name Ready are the same step status.
            var step = new RENVATECWorkflowStep
            {
                RENVATECWorkflowStepStatus = (WorkflowStepStatus)Enum.Parse(typeof(WorkflowStepStatus), "Ready"),
                StepTargetDate = DateTime.UtcNow.AddDays(days)
            };
            Assert.Equal(expected, new RENVATECWorkflow { CurrentRENVATECWorkflowStep = step }.RENVATECWorkflowStatus);
        }

        [Fact]
        public void AnUnknownLanguageFallsBackToEnglish()
        {
            // Both the calling thread's UI culture and the application's current language key are
            // expected to end as en.
            RENVATECApplication.Current.SetCurrentLanguage("xx-unknown-language");
            Assert.Equal("en", Thread.CurrentThread.CurrentUICulture.Name);
            Assert.Equal("en", RENVATECApplication.Current.CurrentLanguage.Key);
        }

        [Fact]
        public void UrlsAndBoxedStringsFromTheWebClient()
        {
            Assert.Equal("http://qdas:81/QDasWeb/main.html", RENVATECApplication.CombineUrl("qdas:81/", "/QDasWeb", "main.html"));
            // A quoted string loses its outer quotes and has its escaped quote unescaped; an
            // unquoted string comes back unchanged.
            Assert.Equal("p\"w", RENVATECApplication.UnboxingJSString("\"p\\\"w\""));
            Assert.Equal("plain", RENVATECApplication.UnboxingJSString("plain"));
        }
    }
}
