/*
 * Checks clsCmdLine and clsToolFunctions.NextString. Switches start with "/" or "-" and are looked
 * up by name, with or without a value. A quoted value keeps its spaces. NextString returns the
 * text before the first separator and leaves the rest in the string it was given by ref.
 */
using PWDC.Classes.CommandLine;
using PWDC.Classes.General;
using Xunit;

namespace PWDC.Tests
{
    public class CmdLineTests
    {
        // The frame's command line that opens the wizard in place of the frame's bars.
        [Fact]
        public void SandboxCommandLineNamesAddinSandboxAndExclusive()
        {
            var cmd = new clsCmdLine("\"C:\\Program Files\\QuaneVel\\QuaneVelFrame.exe\" /EXCLUSIVEADDIN /ADDIN={5F25B385-9066-4CEA-869C-7ED38A22EF80} /SANDBOX");
            Assert.Equal("{5F25B385-9066-4CEA-869C-7ED38A22EF80}", cmd.GetCmdLineEntry("ADDIN").Value);
            // A switch with no value is still found, so only its presence is checked.
            Assert.NotNull(cmd.GetCmdLineEntry("SANDBOX"));
            Assert.NotNull(cmd.GetCmdLineEntry("EXCLUSIVEADDIN"));
        }

        [Fact]
        public void QuotedValueWithSpacesIsOneValue()
        {
            // Both forms, "-Name value" with a space and "/Name=value", give a value, and the
            // surrounding quotes are not part of it.
            var cmd = new clsCmdLine("frame.exe -Lang \"Deutsch neu\" /X=1");
            Assert.Equal("Deutsch neu", cmd.GetCmdLineEntry("Lang").Value);
            Assert.Equal("1", cmd.GetCmdLineEntry("X").Value);
        }

        [Fact]
        public void NextStringCutsAtSeparator()
        {
            string s = "a=b=c";
            Assert.Equal("a", clsToolFunctions.NextString(ref s, "="));
            // Only the first "=" is cut, so the second one stays in the rest, and s now holds
            // "b=c".
            Assert.Equal("b=c", s);
        }
    }
}
