using System;
using System.Linq;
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
    /// <summary>
    /// Builds a project from the user's own DEM, soil and land-cover grids. Unlike StartDemo, it
    /// also adds the DEM as a layer.
    /// </summary>
    class StartNewProject
    {
        private string soilASC, landcovASC, DEMpath, soilDesc, landcovDesc, soilDB, landcovDB;
        private string project, soilLegend, landcovLegend;


        /*Well, the user decides what load up the parameters for the 
         * databases
         * for the soil map and land cover map, the user is prompted to load them 
         * up if and only if they are being asked for. 
         * So if landcover DB is not there, then we know a .dat and .ini is there
         */
        public void GeoWEPPnewProject(string demLocation, string soilASCLocation, string landcoverLocation, string projectName,
            WaitForLoadWindow wait, string SoilDesF, string SoilDBF, string LandCovDesF, string LandCovDBF)
        {

            soilASC = soilASCLocation;
            landcovASC = landcoverLocation;

            DEMpath = demLocation;

            soilDesc = SoilDesF;
            landcovDesc = LandCovDesF;
            soilDB = SoilDBF;
            landcovDB = LandCovDBF;




            // The project name is joined to projects_path with no separator. The same folder holds
            // the map document created below.
            project = GUIdirectories.projects_path + projectName;
            // Unlike the demo's legend names, these are full paths inside the project folder.
            soilLegend = project + "\\SoilColorsRenderer.txt";
            landcovLegend = project + "\\defaultLCrenderInfo.txt";


            /************************PROCESS BEGIN***********************/

            wait.Show();
            // When the folder cannot be created, only the wait window is disposed and the rest is
            // skipped.
            if (SetProjectFolder.CreateFolder(project, wait) == false)
            {
                wait.Dispose();
            }
            else
            {

                MessageBox.Show("This process may take a few moments.\nThe data has to be prepared and loaded into ArcMap.");

                //Loading up the ascii to the created folder then use that workspace
                Directory.SetCurrentDirectory(project);

                //we process the DEM first.It gives me the readable format for the dem. yey!
                //set the folder for the files that the WEPP soll requires.
                SetProjectFolder.SetProjFolder(GUIdirectories.requireFiles, project);
                //processing the tmpdem1.dat
                tmpdem1Creator.createInput(DEMpath, project);


                // turns DEM file to network, hillslope and slope files.
                string batchFile = "\\startup.bat";
                // Must follow createInput, which writes dem.asc and tmpdem1.dat. These steps and
                // DEDNM_RASFOR produce NETFUL.asc, which is read by the raster conversion below.
                CreateNetwork.WriteBatchFile(batchFile, project);
                CreateNetwork.RunBatch(batchFile, project);//this is for WEPP 2010.323
                //DEDNM_RASFOR stuffpocesses them for the NETFUL,SOILFLE and SLOPES files. 
                DEDNM_RASFOR.runThis(project, DEMpath); //launch DEDNM


                // Must exist before Network.tif and DEM.tif are written into it.
                Directory.CreateDirectory(project + "\\RasterDataset");//make a directory to hold raster dataset. Really!?

                wait.Show();
                // Must come before the geoprocessing and ArcObjects calls that follow.
                LaunchMap.license();
                //making the network converted to Raster
                  ASCII_To_Raster.atr(project + "\\NETFUL.asc", project + "\\RasterDataset\\Network.tif","INTEGER");


                //this is the launchMap that we have.
                IDocument doc = new MxDocumentClass();
                IApplication myApp = LaunchMap.makeAppObject(project + "\\" + projectName, doc);
                IMxDocument mxDoc = (IMxDocument)doc;


                //creating raster objects to be used.
                IObjectFactory appObjectFactory = myApp as IObjectFactory;
                // As in StartDemo, the factory is created in the ArcMap process through
                // IObjectFactory from the braced class GUID.
                Type type = typeof(RasterWorkspaceFactoryClass);
                string progID = type.GUID.ToString("B");
                IWorkspaceFactory wFac = (IWorkspaceFactory)appObjectFactory.Create(progID);
                // Dataset names opened below are relative to this project-folder workspace.
                IRasterWorkspace rWork = (IRasterWorkspace)wFac.OpenFromFile(project, 0);
                //creating a IRasterLayer and initializing it
                IRasterLayer rLayer = (IRasterLayer)appObjectFactory.Create("esriCarto.RasterLayer");
                IRasterLayer rDEM = (IRasterLayer)appObjectFactory.Create("esriCarto.RasterLayer");

                //the soilmap and the landcovmap prepper. it just makes a raster out of teh ascii.
                //the new values are retrieved and a file is written for that new file.
                SoilLandCover_Prepper getSoilLC = new SoilLandCover_Prepper();
                getSoilLC.soilPrep(soilASC, project, DEMpath, appObjectFactory, rWork, soilDesc, soilDB);
                getSoilLC.LC_Prep(landcovASC, project, DEMpath, appObjectFactory, rWork, landcovDesc, landcovDB);

                //creating the rendere we will pass to it
                //unique value renderer works on a string value
                IRasterUniqueValueRenderer rUniRender = (IRasterUniqueValueRenderer)appObjectFactory.Create("esriCarto.RasterUniqueValueRenderer");
                IRasterUniqueValueRenderer rLCRender = (IRasterUniqueValueRenderer)appObjectFactory.Create("esriCarto.RasterUniqueValueRenderer");
                IRasterUniqueValueRenderer rSoilRender = (IRasterUniqueValueRenderer)appObjectFactory.Create("esriCarto.RasterUniqueValueRenderer");


                //this is for soil renderer here. we do more. incase there is not soilmap
                if (getSoilLC.getLC_Rst().Valid) RendererCreator.SoilrstCreate2(getSoilLC.getLC_Rst(), rLCRender, appObjectFactory,
                    landcovLegend, landcovDesc == "" ? project + "\\landcov.txt" : landcovDesc, false);

                // Only an empty string selects the default description file in the project folder;
                // a null value is passed through as is. The last flag is true for soil and false
                // for land cover.
                if (getSoilLC.getSoilRst().Valid) RendererCreator.SoilrstCreate2(getSoilLC.getSoilRst(), rSoilRender, appObjectFactory,
                    soilLegend, soilDesc == "" ? project + "\\soilsmap.txt" : soilDesc, true);

                //reversed order, from top -> bottom
                mxDoc.AddLayer(getSoilLC.getLC_Rst());
                mxDoc.AddLayer(getSoilLC.getSoilRst());

                //We are going to the dem file to an asciifile.
                string demProcessed = Path.Combine(project, "dem.asc");
                // FLOAT keeps fractional elevations; the channel grid is converted as INTEGER
                // codes.
                if (File.Exists(demProcessed)) ASCII_To_Raster.atr(demProcessed, Path.Combine(project, "RasterDataset\\DEM.tif"), "FLOAT");


                // This opens DEM.tif whether or not the conversion above ran. It therefore relies
                // on dem.asc having been written by tmpdem1Creator.createInput.
                IRasterDataset rDEMDataset = rWork.OpenRasterDataset("RasterDataset\\DEM.tif");
                rDEM.CreateFromDataset(rDEMDataset);
                rDEM.Name = "DEM";
                // Added after soil and land cover so it draws above them, and before the network
                // so the channels stay on top.
                mxDoc.AddLayer(rDEM);



                //the network.tif.
                IRasterDataset rDataset = rWork.OpenRasterDataset("RasterDataset\\Network.tif");
                rLayer.CreateFromDataset(rDataset);
                rLayer.Name = "Network.tif";


                //this is the render for the network files here. 
                RendererCreator.RasterUniqueRender(rLayer, "cyan", "channels", rUniRender, appObjectFactory);
                mxDoc.AddLayer(rLayer);



                mxDoc.UpdateContents();
                mxDoc.ActivatedView.Refresh();
                Console.Out.WriteLine("End of Processing");
                // Ends this program's message loops once the document holds all layers.
                System.Windows.Forms.Application.Exit();
            }








        }
    }
}
