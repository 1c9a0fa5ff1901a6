/*
 * Builds a demo GeoWEPP project from a named example folder and shows it in a new ArcMap document.
 * The project folder is created first; if that fails, only the wait window is disposed. Otherwise
 * the DEM is reformatted into tmpdem1.dat, the startup batch file and DEDNM/RASFOR are run, and
 * the example's legends, maps and databases are copied in. NETFUL.asc then becomes
 * RasterDataset\Network.tif. The soil, land cover and network rasters are opened through one
 * raster workspace rooted at the project folder, rendered and added as layers. Finally the
 * application exits.
 */
using System;
using ESRI.ArcGIS.ConversionTools;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Carto;
using System.IO;
using ESRI.ArcGIS.Display;
using System.Runtime.InteropServices;
using System.Windows.Forms;
namespace GEOWEPPInterface1
{
    class StartDemo
    {
        /// <summary>
        /// The example name is used twice: as the folder under Example_data and as the project and
        /// map name.
        /// </summary>
        public void GeoWEPPdemo(string example, WaitForLoadWindow wait)
        {

            string demo_directory_name = "Example_data";
            // For an example named X, this is geowepp_path\Example_data\X. The file names below
            // start with a backslash so they can be appended directly.
            string file_path = GUIdirectories.geowepp_path + "\\" + demo_directory_name + "\\" + example;
            System.Console.WriteLine(file_path);

            string f_soil = "\\soilsmap.asc";
            string f_landcov = "\\landcov.asc";
            string f_dem = "\\dem.asc";

            string f_soilDescMap = "\\soilsmap.txt";
            string f_LandcovDescMap = "\\landcov.txt";

            string f_soilsDB = "\\soilsdb.txt";
            string f_landcovDB = "\\landusedb.txt";

            // No separator is added here, so projects_path must already end in one for the project
            // to sit inside it.
            string project_location = GUIdirectories.projects_path + example;
            string f_utm = "\\utmzone.txt";

            string SoilLegend = "\\soilLegend.txt";
            string LandcoverLegend = "\\landcovLegend.txt";


            // A false result ends the demo with nothing created or copied.
            if (SetProjectFolder.CreateFolder(project_location, wait) == false)
            {
                wait.Dispose();

            }
            else
            {

                MessageBox.Show("This process may take a few moments.\nThe data has to be prepared and loaded into ArcMap.");

                // Setting the current directory makes any relative paths in the following steps
                // resolve inside the project folder.
                Directory.SetCurrentDirectory(project_location);
                SetProjectFolder.SetProjFolder(GUIdirectories.requireFiles, project_location);
                // createInput writes dem.asc and tmpdem1.dat into the project. It reports its own
                // errors in a message box and does not pass them on, so the demo continues even if
                // those files are not written.
                tmpdem1Creator.createInput(file_path + f_dem, project_location);

                string batchFile = "\\startup.bat";
                // The batch file must be written before RunBatch runs it in the project folder.
                CreateNetwork.WriteBatchFile(batchFile, project_location);
                CreateNetwork.RunBatch(batchFile, project_location); //this is for WEPP 2010.323
                DEDNM_RASFOR.runThis(project_location, file_path + f_dem); //launch DEDNM and RASFOR
                Directory.CreateDirectory(project_location + "\\RasterDataset");//make a directory to hold raster dataset. Really!?

                // File.Copy without overwrite throws if the target exists, so reusing a project
                // folder that already holds these files fails here.
                File.Copy(file_path + SoilLegend, project_location + SoilLegend);
                File.Copy(file_path + LandcoverLegend, project_location + LandcoverLegend);
                File.Copy(file_path + f_utm, project_location + f_utm); //utm file is created.
                File.Copy(file_path + f_soilDescMap, project_location + f_soilDescMap); //map for soil desc
                File.Copy(file_path + f_LandcovDescMap, project_location + f_LandcovDescMap); //map of landcover desc
                File.Copy(file_path + f_soil, project_location + f_soil); //copies soil ascii
                File.Copy(file_path + f_landcov, project_location + f_landcov);


                //test if the file exists.
                if (File.Exists(file_path + f_soilsDB)) File.Copy(file_path + f_soilsDB, project_location + f_soilsDB);

                // The soils database is copied only if present, but this copy throws when the land
                // cover database is missing.
                File.Copy(file_path + f_landcovDB, project_location + f_landcovDB); //copies landcov database

                LaunchMap.license();
                //making the network converted to Raster
                
                ASCII_To_Raster.atr(project_location + "\\NETFUL.asc", project_location + "\\RasterDataset\\Network.tif", "INTEGER");
                //this is the launchMap that we have.
                IDocument doc = new MxDocumentClass();
                IApplication myApp = LaunchMap.makeAppObject(project_location + "\\" + example, doc);
                IMxDocument mxDoc = (IMxDocument)doc;


                //creating raster objects to be used.
                IObjectFactory appObjectFactory = myApp as IObjectFactory;
                // The raster workspace factory is created through the ArcMap object factory, using
                // the class GUID in braced form.
                Type type = typeof(RasterWorkspaceFactoryClass);
                string progID = type.GUID.ToString("B");
                IWorkspaceFactory wFac = (IWorkspaceFactory)appObjectFactory.Create(progID);
                // Raster names opened later, such as RasterDataset\Network.tif, are relative to
                // this workspace's project folder.
                IRasterWorkspace rWork = (IRasterWorkspace)wFac.OpenFromFile(project_location, 0);
                //creating a IRasterLayer and initializing it
                IRasterLayer rLayer = (IRasterLayer)appObjectFactory.Create("esriCarto.RasterLayer");

                //the soilmap and the landcovmap prepper
                SoilLandCover_Prepper getSoilLC = new SoilLandCover_Prepper();
                // Both preps must run before the renderers below, because those renderers read the
                // rasters that getSoilRst and getLC_Rst return.
                getSoilLC.soilPrep(file_path + f_soil, project_location, f_dem, appObjectFactory, rWork, f_soilDescMap, f_soilsDB);
                getSoilLC.LC_Prep(file_path + f_landcov, project_location, f_dem, appObjectFactory, rWork, f_LandcovDescMap, f_landcovDB);


                //creating the rendere we will pass to it
                //unique value renderer works on a string value
                IRasterUniqueValueRenderer rUniRender = (IRasterUniqueValueRenderer)appObjectFactory.Create("esriCarto.RasterUniqueValueRenderer");
                IRasterUniqueValueRenderer rLCRender = (IRasterUniqueValueRenderer)appObjectFactory.Create("esriCarto.RasterUniqueValueRenderer");
                IRasterUniqueValueRenderer rSoilRender = (IRasterUniqueValueRenderer)appObjectFactory.Create("esriCarto.RasterUniqueValueRenderer");

                // This dataset exists only because the ASCII_To_Raster call above wrote it.
                IRasterDataset rDataset = rWork.OpenRasterDataset("RasterDataset\\Network.tif");
                rLayer.CreateFromDataset(rDataset);
                rLayer.Name = "Network.tif";

                //this will be the render for the network files here. 
                RendererCreator.RasterUniqueRender(rLayer, "cyan", "channels", rUniRender, appObjectFactory);



                //this is for soil renderer here. we do more. incase there is not soilmap
                if (getSoilLC.getLC_Rst().Valid) RendererCreator.SoilrstCreate(getSoilLC.getLC_Rst(), rLCRender, appObjectFactory, project_location + LandcoverLegend);
                // Renderers are set only on valid rasters, but both layers are still added below.
                if (getSoilLC.getSoilRst().Valid) RendererCreator.SoilrstCreate(getSoilLC.getSoilRst(), rSoilRender, appObjectFactory, project_location + SoilLegend);

                //addig to the map view...
                mxDoc.AddLayer(getSoilLC.getLC_Rst());
                mxDoc.AddLayer(getSoilLC.getSoilRst());
                mxDoc.AddLayer(rLayer);



                // Updating contents and refreshing the view makes the newly added layers appear.
                mxDoc.UpdateContents();
                mxDoc.ActivatedView.Refresh();

                Console.Out.WriteLine("End of Processing");
                // Exits the Windows Forms message loop once the map has been built.
                System.Windows.Forms.Application.Exit();
            }
        }
    }
}
