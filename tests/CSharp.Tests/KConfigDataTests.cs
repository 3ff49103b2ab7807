/*
 * Tests of the KConfigData library, run through its public members. They cover splitting a command
 * text at its [prm:Name] markers, which driver parameters count as valid and what their minimum
 * values are, enum descriptions, checking and copying button images, and reading a scenario's
 * deleted flag from JSON. Each test builds its own input. The image test works in a new temporary
 * folder set as Utl.WorkingDirectory and deletes it at the end.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using KConfigData;
using KConfigData.DriverParams;
using KConfigData.JsonObjects;
using Newtonsoft.Json;
using Xunit;

namespace CSharp.Tests
{
    public class DriverParamSetTests
    {
        /// <summary>
        /// Three parameters: Vol is an interval from 0 to 100, Src is a list with one value, and
        /// Bad is an interval whose minimum equals its maximum, which the tests expect to be
        /// treated as invalid.
        /// </summary>
        static DriverParamSet Set()
        {
            var set = new DriverParamSet();
            var vol = new DriverParam { Name = "Vol", ParamType = DriverParamType.PossibleInterval };
            vol.PossibleInterval.MinVal = 0; vol.PossibleInterval.MaxVal = 100;
            var src = new DriverParam { Name = "Src", ParamType = DriverParamType.PossibleValues };
            src.PossibleValueList.Add(new ParamPossibleValue { UserValue = "HDMI 1", DeviceValue = "H1" });
            var bad = new DriverParam { Name = "Bad", ParamType = DriverParamType.PossibleInterval };
            bad.PossibleInterval.MinVal = 5; bad.PossibleInterval.MaxVal = 5;
            set.DriverParamList.AddRange(new[] { vol, src, bad });
            return set;
        }

        [Fact]
        public void CommandSplitsIntoFragmentsLinkedToParams()
        {
            var frags = Set().GetCommandFragmentParams("VOL [prm:Vol] IN [prm:Unknown]");
            // Text and parameter names alternate, and after the last marker comes an empty text
            // fragment; an unknown name still gives a fragment holding that name.
            Assert.Equal(new[] { "VOL ", "Vol", " IN ", "Unknown", "" }, frags.Select(f => f.Content));
            Assert.Equal(DriverParamFragmentType.Param, frags[1].ParamFragmentType);
            Assert.Equal("Vol", frags[1].Param.Name);
            // A name missing from the set links no parameter.
            Assert.Null(frags[3].Param);
            Assert.Equal(new[] { "Vol", "Src" }, DriverParam.GetCommandParams("A[prm:Vol]B[prm:Src]"));
            Assert.Empty(DriverParam.GetCommandParams("no params"));
        }

        [Fact]
        public void ValidityAndMinValuesFollowValuesAndIntervals()
        {
            var set = Set();
            // Bad is dropped and the order of the rest is kept.
            Assert.Equal(new[] { "Vol", "Src" }, set.CopyValidParameters().DriverParamList.Select(p => p.Name));
            // An interval gives its minimum as text, and a value list gives the device value of
            // its entry ("H1", not "HDMI 1").
            Assert.Equal("0", set.GetMinValue("Vol"));
            Assert.Equal("H1", set.GetMinValue("Src"));
            // An invalid parameter gives an empty string, and so does "vol", since names match
            // case-sensitively.
            Assert.Equal("", set.GetMinValue("Bad"));
            Assert.Equal("", set.GetMinValue("vol"));
            // A value list with no entries is invalid, and so is an entry whose device value is
            // only blank.
            Assert.False(new DriverParam { ParamType = DriverParamType.PossibleValues }.IsValid);
            Assert.False(new ParamPossibleValue { UserValue = "x", DeviceValue = " " }.IsValid);
        }
    }

    public class UtlTests
    {
        [Fact]
        public void EnumDescriptionFallsBackToName()
        {
            // RelayCommand has a description that differs from its name; ADIOMode.Unknown is
            // expected to come back as its own name.
            Assert.Equal("Port Switch", Utl.GetEnumDescription(ScriptActionType.RelayCommand));
            Assert.Equal("Unknown", Utl.GetEnumDescription(ADIOMode.Unknown));
        }

        /// <summary>
        /// Saves a PNG of the given size with one pixel set, so that different colours give files
        /// with different contents.
        /// </summary>
        static string Image(string dir, string name, int w, int h, Color c)
        {
            var path = Path.Combine(dir, name);
            using (var bmp = new Bitmap(w, h)) { bmp.SetPixel(0, 0, c); bmp.Save(path, ImageFormat.Png); }
            return path;
        }

        [Fact]
        public void ImagesAreCheckedAndAddedToButtonImagesFolder()
        {
            var work = Path.Combine(Path.GetTempPath(), "kcfg-img-" + Guid.NewGuid().ToString("N"));
            var src = Path.Combine(work, "src");
            Directory.CreateDirectory(src);
            // Setting the working directory is expected to create its ButtonImages subfolder.
            Utl.WorkingDirectory = work;
            var folder = Path.Combine(work, "ButtonImages");
            Assert.True(Directory.Exists(folder));

            var small = Image(src, "ok.png", 10, 10, Color.Red);
            Assert.True(UtlImages.IsImageValidate(small));
            // A 5000 by 1 image is rejected, and so is a text file with a .png extension.
            Assert.False(UtlImages.IsImageValidate(Image(src, "wide.png", 5000, 1, Color.Red)));
            File.WriteAllText(Path.Combine(src, "text.png"), "not an image");
            Assert.False(UtlImages.IsImageValidate(Path.Combine(src, "text.png")));

            Assert.Equal(Path.Combine(folder, "ok.png"), UtlImages.AddImageToButtonImagesDirectory(small));
            // Adding the same file again returns the same path instead of making a second copy.
            Assert.Equal(Path.Combine(folder, "ok.png"), UtlImages.AddImageToButtonImagesDirectory(small));
            var other = Path.Combine(work, "ok.png");
            File.WriteAllText(other, "a different file under the same name");
            // A different file under a name that is already taken gets the suffix _1.
            Assert.Equal(Path.Combine(folder, "ok_1.png"), UtlImages.AddImageToButtonImagesDirectory(other));
            // A non-ASCII name is replaced by its character code: é is U+00E9, which is 233.
            Assert.Equal("233.png", Path.GetFileName(UtlImages.AddImageToButtonImagesDirectory(Image(src, "\u00e9.png", 2, 2, Color.Blue))));
            Assert.False(UtlImages.IsButtonImagesDirectoryToBig());
            Directory.Delete(work, true);
        }
    }

    public class ScenarioDataTests
    {
        static bool IsNotDeleted(string json) => JsonConvert.DeserializeObject<ScenarioData>(json).IsNotDeleted();

        [Fact]
        public void DeletedFlagAsBooleanOrNumberCountsAsDeleted()
        {
            // Both true and 1 count as deleted; false and 0 do not.
            Assert.False(IsNotDeleted("{\"deleted\":true}"));
            Assert.False(IsNotDeleted("{\"deleted\":1}"));
            Assert.True(IsNotDeleted("{\"deleted\":false}"));
            Assert.True(IsNotDeleted("{\"deleted\":0}"));
        }
    }
}
