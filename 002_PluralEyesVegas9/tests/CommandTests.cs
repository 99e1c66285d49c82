using System;
using System.IO;
using System.Linq;
using Sony.Vegas;
using Xunit;

namespace PluralEyesVegas9.Tests
{
    /// <summary>Issue 5: the Tools command from its start to the main dialog.</summary>
    public class CommandTests
    {
        static Vegas Project()
        {
            return Host.Project(Host.Noise(1, 2), Host.Noise(2, 2));
        }

        [Fact]
        public void UnsavedProjectAsksToSaveFirst()
        {
            Vegas vegas = Project();
            vegas.Project.FilePath = null;
            string said = null;
            Assert.Equal(new[] { "MessageBoxForm" }, Host.Run(vegas, f => (said = Host.Text(f)) != null && Host.Close(f)));
            Assert.Contains("Please save the project first.", said);
        }

        [Fact]
        public void ExpiredTrialShowsTrialDialogWithoutContinueAfterOpeningNextNumberedLog()
        {
            Host.HydraTestSetDaysLeft(-2);
            Vegas vegas = Project();
            bool canContinue = true;
            for (int run = 0; run < 2; run++)
            {
                Assert.Equal(new[] { "TrialManagerForm" }, Host.Run(vegas,
                    f => f is TrialManagerForm && !(canContinue = Host.Find(f, "continueButton").Enabled) && Host.Close(f)));
            }
            string logs = Path.Combine(Host.Folder(vegas), "pluraleyes");
            Assert.Equal(new[] { "pluraleyes000.dat", "pluraleyes001.dat" }, Directory.GetFiles(logs).Select(Path.GetFileName).OrderBy(n => n));
            Assert.Contains("DaysLeft: start", File.ReadAllText(Path.Combine(logs, "pluraleyes001.dat")));
        }
    }
}
