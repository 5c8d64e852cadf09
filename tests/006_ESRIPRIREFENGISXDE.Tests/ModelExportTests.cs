/*
 * Tests what the export model writes for records of the roads dataset. Four cases are covered: a
 * record count large enough to overflow a small writer stack if records were written nested, a
 * child element that names its own dataset, a quote inside an attribute value, and coordinate
 * formatting under a German culture. Roads opens the TestData source table so a test can change it
 * before exporting. Export runs one export with a chosen stack size and loads the written file.
 * The culture test sits in its own collection with parallelization disabled, because it changes
 * process-wide culture defaults.
 */
using System;
using System.Globalization;
using System.IO;
using Path = System.IO.Path;
using System.Linq;
using System.Threading;
using System.Xml;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.PRIREFEN.GISXDE;
using ESRI.PRIREFEN.GISXDE.Config;
using ESRI.PRIREFEN.GISXDE.Exporter;
using Xunit;

namespace GISXDE.Tests
{
    /// <summary>What the export model writes for the records of the roads dataset.</summary>
    public class ModelExportTests
    {
        /// <summary>
        /// Opens the roads table of the source geodatabase directly, so edits made through it are
        /// seen by the next export.
        /// </summary>
        internal static IFeatureClass Roads(TestData d)
        {
            return ((IFeatureWorkspace)new FileGDBWorkspaceFactoryClass().OpenFromFile(d.Source, 0)).OpenFeatureClass("roads");
        }

        /// <summary>
        /// Runs a fresh exporter on d.Config, which is read at this call, so a test may rewrite it
        /// first. A failed export fails the test with every message joined. The output is out.xml
        /// in d.Dir each time, so a second call overwrites it.
        /// </summary>
        internal static XmlDocument Export(TestData d, int stackSize)
        {
            GDEExporter exporter = new GXDE().newGDEExporter();
            // Set before loading and exporting; the tests pass either the default export thread
            // stack size or a smaller one.
            exporter.StackSize = stackSize;
            exporter.LoadConfigurationPath(d.Config);
            string outFile = Path.Combine(d.Dir, "out.xml");
            Assert.True(exporter.Export(outFile), string.Join("\n", exporter.Messages.Select(m => m.Message)));
            var doc = new XmlDocument();
            doc.Load(outFile);
            return doc;
        }

        [Fact]
        public void WritesEveryRecordOfALargeDatasetOnASmallStack()
        {
            using (var d = new TestData())
            {
                IFeatureClass roads = Roads(d);
                // An insert cursor with buffering on; one feature buffer is refilled and inserted
                // for each road.
                IFeatureCursor insert = roads.Insert(true);
                IFeatureBuffer buffer = roads.CreateFeatureBuffer();
                for (int i = 0; i < 1500; i++)
                {
                    // Each road is a vertical unit segment at x = i, named R0 to R1499.
                    buffer.Shape = TestData.Line(i, 0, i, 1);
                    buffer[roads.FindField("NAME")] = "R" + i;
                    insert.InsertFeature(buffer);
                }

                // A 256 KB writer stack holds about a thousand nested record writes, so a record count past that
                // overflows it unless each record is written at the same depth.
                XmlDocument doc = Export(d, 256 * 1024);
                // 1500 inserted roads plus the two TestData roads, Main and Side.
                Assert.Equal(1502, doc.SelectNodes("//RECORD").Count);
                // The last record written is the last one inserted, R1499, so no record is lost at
                // the end.
                Assert.Equal("R1499", doc.SelectSingleNode("(//RECORD)[last()]/NAME").InnerText);
            }
        }

        [Fact]
        public void AChildWithItsOwnDatasetNameReadsItsOwnDataset()
        {
            using (var d = new TestData())
            {
                IFeatureClass roads = Roads(d);
                // rivers is created in the same workspace with the roads field set, so it has a
                // NAME field too.
                IFeatureClass rivers = ((IFeatureWorkspace)((IDataset)roads).Workspace).CreateFeatureClass("rivers", roads.Fields, null, null, esriFeatureType.esriFTSimple, "Shape", "");
                IFeature nile = rivers.CreateFeature();
                nile.Shape = TestData.Line(0, 0, 1, 1);
                nile[rivers.FindField("NAME")] = "Nile";
                nile.Store();
                string name = "<ELEMENT Name='NAME' Origin='Data' DataSource='Value' DataProperty='Value' Identity='FieldName' IdentityValue='NAME'/>";
                // DATA reads roads, and its ROADS child writes records from that dataset while
                // RIVERS names rivers, so each child's records must come from its own table; both
                // record elements share the same NAME element.
                File.WriteAllText(d.Config, "<ROOT Name='GXDEDATA'><WORKSPACE Name='Workspace1'><GEODATABASE Database_Location='" + d.Source + "'/></WORKSPACE>" +
                    "<ELEMENT Name='DATA' DataLocation='Workspace1' DatasetName='roads'><ELEMENT Name='ROADS'><ELEMENT Name='ROAD'>" + name + "</ELEMENT></ELEMENT>" +
                    "<ELEMENT Name='RIVERS' DatasetName='rivers'><ELEMENT Name='RIVER'>" + name + "</ELEMENT></ELEMENT></ELEMENT></ROOT>");

                XmlDocument doc = Export(d, GXDEConstants.ExportThreadDefaultStackSize);
                Assert.Equal(new[] { "Main", "Side" }, doc.SelectNodes("//ROADS/ROAD/NAME").Cast<XmlNode>().Select(n => n.InnerText));
                Assert.Equal(new[] { "Nile" }, doc.SelectNodes("//RIVERS/RIVER/NAME").Cast<XmlNode>().Select(n => n.InnerText));
            }
        }

        [Fact]
        public void EscapesAQuoteInTheAttributeOfTheOnlyRecord()
        {
            using (var d = new TestData())
            {
                IFeatureClass roads = Roads(d);
                // Deleting object 2 (Side, stored second by TestData) leaves Main as the only
                // record.
                roads.GetFeature(2).Delete();
                IFeature main = roads.GetFeature(1);
                main[roads.FindField("NAME")] = "Main \"A\"";
                main.Store();
                // Target='Attribute' writes NAME as an attribute of RECORD instead of a child
                // element, so the quotes must be escaped inside an attribute value.
                File.WriteAllText(d.Config, File.ReadAllText(d.Config).Replace("<ELEMENT Name='NAME' ", "<ELEMENT Name='NAME' Target='Attribute' "));

                XmlDocument doc = Export(d, GXDEConstants.ExportThreadDefaultStackSize);
                // GetAttribute gives back unescaped text, so this holds only if the file parsed
                // and the quotes came through intact.
                Assert.Equal("Main \"A\"", ((XmlElement)doc.SelectSingleNode("//RECORD")).GetAttribute("NAME"));
            }
        }
    }

    /// <summary>
    /// Tests in this collection do not run beside others, so no other test sees the changed culture
    /// defaults.
    /// </summary>
    [CollectionDefinition("process culture", DisableParallelization = true)]
    public class ProcessCultureCollection { }

    /// <summary>Point coordinates under a culture whose decimal separator is a comma.</summary>
    [Collection("process culture")]
    public class ModelExportCultureTests
    {
        [Fact]
        public void WritesCoordinatesWithADecimalPointUnderACommaCulture()
        {
            using (var d = new TestData())
            {
                IFeatureClass roads = ModelExportTests.Roads(d);
                IFeature main = roads.GetFeature(1);
                // Main's first vertex becomes (0.5, 1.25), values whose text needs a decimal
                // separator.
                main.Shape = TestData.Line(0.5, 1.25, 10, 5);
                main.Store();

                // Both the default for new threads and the current thread's culture are saved, so
                // both can be restored even if the export runs on another thread.
                CultureInfo before = CultureInfo.DefaultThreadCurrentCulture, current = Thread.CurrentThread.CurrentCulture;
                // de-DE writes 0.5 as 0,5, so a writer that uses the current culture would fail
                // the assertions.
                CultureInfo.DefaultThreadCurrentCulture = Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
                try
                {
                    XmlDocument doc = ModelExportTests.Export(d, GXDEConstants.ExportThreadDefaultStackSize);
                    Assert.Equal("0.5", doc.SelectSingleNode("//RECORD[NAME='Main']/SHAPE/Point[1]/X").InnerText);

                    // The second export writes SHAPE as an attribute, which covers the attribute
                    // writing path; there Y of the first point is checked.
                    File.WriteAllText(d.Config, File.ReadAllText(d.Config).Replace("<ELEMENT Name='SHAPE' ", "<ELEMENT Name='SHAPE' Target='Attribute' "));
                    doc = ModelExportTests.Export(d, GXDEConstants.ExportThreadDefaultStackSize);
                    Assert.Equal("1.25", ((XmlElement)doc.SelectSingleNode("//RECORD[NAME='Main']/SHAPE/Point[1]")).GetAttribute("Y"));
                }
                finally
                {
                    // Restored in finally, so a failed assertion does not leave the German culture
                    // for later tests.
                    CultureInfo.DefaultThreadCurrentCulture = before;
                    Thread.CurrentThread.CurrentCulture = current;
                }
            }
        }
    }
}
