/*
 * Drives the plug-in's commands end to end through CommandLine.Run, feeding it scripted input and
 * checking both the printed text and the objects left in the working drawing. Run loads the
 * plug-in's assembly into a new, empty drawing. Drawing then reads that drawing back. Listed turns
 * AlignEntityProp's entity lines into kinds and lengths. Each test starts from nothing and uses
 * the PLINE command to draw a polyline where it needs one.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.Land.DatabaseServices;
using CadHost;
using Xunit;

namespace AlignmentSample01_CS.Tests
{
    /// <summary>Each test types commands into the stand-in host's command line with the plug-in loaded.</summary>
    public class AlignmentCommandsTests
    {
        /// <summary>
        /// Four vertices give three segments with a 90-degree bend at (100,0) and at (100,100); the
        /// final empty line ends PLINE.
        /// </summary>
        const string Pline = "PLINE\n0,0\n100,0\n100,100\n200,100\n\n";

        static string Run(string input)
        {
            var output = new StringWriter();
            // Passing the assembly's path lets the host load the plug-in as NETLOAD would, so each
            // call works on a fresh drawing.
            CommandLine.Run(typeof(AlignmentCommands).Assembly.Location, new StringReader(input), output);
            return output.ToString();
        }

        static DBObject[] Drawing => HostApplicationServices.WorkingDatabase.Objects.Values.ToArray();

        /// <summary>The kind and length of each line that AlignEntityProp printed, checking its number.</summary>
        static (string Kind, double Length)[] Listed(string output)
        {
            // Words are split on single spaces, so word 1 holds the entity number, word 5 the kind
            // and word 7 the length.
            string[][] lines = output.Split('\n').Where(l => l.StartsWith("Entity NO.:")).Select(l => l.Split(' ')).ToArray();
            for (int i = 0; i < lines.Length; i++) Assert.Equal("NO.:" + (i + 1), lines[i][1]);
            return lines.Select(w => (w[5], double.Parse(w[7]))).ToArray();
        }

        static double Distance(double x1, double y1, double x2, double y2) => Math.Sqrt((x2 - x1) * (x2 - x1) + (y2 - y1) * (y2 - y1));

        [Fact]
        public void CrAlignTurnsThePickedPolylineIntoAnAlignment()
        {
            // The polyline is the drawing's first object, so its handle is 1, and the alignment
            // that CrAlign adds next gets handle 2.
            string output = Run(Pline + "CrAlign\n1\n");

            Assert.Contains("Added 2 Alignment Test_Alignment", output);
            // Only one object remains, so CrAlign must have erased the polyline it used.
            var alignment = Assert.IsType<Alignment>(Assert.Single(Drawing));
            // Five entities are the three lines plus one arc at each of the two bends.
            Assert.Equal(5, alignment.Entities.Count());
        }

        [Fact]
        public void AlignEntityPropListsEachEntityWithItsLength()
        {
            var listed = Listed(Run(Pline + "CrAlign\n1\nAlignEntityProp\n2\n"));

            // Each bend turns by pi/2, so the tangent is trimmed by r*tan(pi/4) = r at each bend;
            // with r = 10 each arc is about 15.708 long.
            double r = Alignment.DefaultCurveRadius, arc = r * Math.PI / 2;
            Assert.Equal(new[] { "LINE.", "ARC.", "LINE.", "ARC.", "LINE." }, listed.Select(e => e.Kind));
            // The outer lines lose r once and the middle line loses it at both ends, giving 90, 80
            // and 90 for r = 10; rounding absorbs floating-point noise.
            Assert.Equal(new[] { 100 - r, arc, 100 - 2 * r, arc, 100 - r }.Select(l => Math.Round(l, 6)), listed.Select(e => Math.Round(e.Length, 6)));
        }

        [Fact]
        public void CreateAlignmentByLayoutBuildsFiveEntitiesOnceAndAbortsTheSecondRun()
        {
            string output = Run("CreateAlignmentByLayout\nCreateAlignmentByLayout\nAlignEntityProp\n1\n");

            Assert.Equal("Alignment_ByLayout", Assert.Single(Drawing).Name);
            var listed = Listed(output);
            Assert.Equal(new[] { "LINE.", "ARC.", "LINE.", "ARC.", "Spiral." }, listed.Select(e => e.Kind));
            // A line's length must match the straight distance between these two points to 9
            // decimal places.
            Assert.Equal(Distance(1649.0112, 1373.0668, 1662.3295, 1370.5427), listed[0].Length, 9);
            Assert.Equal(Distance(1673.2168, 1361.2231, 1686.6663, 1323.4611), listed[2].Length, 9);
            Assert.All(listed, e => Assert.True(e.Length > 0));
        }

        [Fact]
        public void CancelledOrWrongPicksAndRefusalsEndTheCommands()
        {
            // The picks are: two empty ones, then handle 1 (a polyline, not an alignment), then a
            // valid CrAlign, then a second polyline (handle 3) fed to CrAlign under a name that is
            // already taken.
            string output = Run(Pline + "CrAlign\n\nAlignEntityProp\n\nAlignEntityProp\n1\nCrAlign\n1\n" + Pline + "CrAlign\n3\n");

            string[] lines = output.Split('\n');
            Assert.Contains("Exiting, Try Again", output);
            // The whole line must match exactly, so this wording is counted apart from the message
            // checked above.
            Assert.Equal(2, lines.Count(l => l == "Existing, Try again"));
            Assert.Contains("An alignment named Test_Alignment already exists", lines);
            // Objects come back in handle order: the alignment (2), then the second polyline (3),
            // which survives the refused run.
            Assert.Equal(new[] { "Alignment", "Polyline" }, Drawing.Select(o => o.GetType().Name));
        }
    }
}
