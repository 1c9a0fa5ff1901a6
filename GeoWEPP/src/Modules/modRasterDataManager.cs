using System;
using System.Windows.Forms;

using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ConversionTools;

using System.IO;
using SysWinForm = System.Windows.Forms;

namespace GeoWEPP.Modules
{
    /// <summary>
    /// Builds and removes the raster datasets and map layers for channels, subcatchments and WEPP
    /// soil-loss grids. Every dataset lives in the RasterDataset_Foldername folder under
    /// WorkingDir, and map layers are found by display name.
    /// </summary>
    class modRasterDataManager
    {
        //*************************************************************************************************************************
        // 'Project  : GeoWEPP Extension
        // 'File     : clsRasterDataManager.cls
        // 'Function : Create raster dataset of channel network, subcatchments, and WEPP modeling result
        //*************************************************************************************************************************

        /// <summary>
        /// populate new raster and layer of stream networks
        /// </summary>
        /// <param name="netful_asc">input network file</param>
        public void CreateChannel(string netful_asc, IMxDocument inMxDoc)
        {
            try
            {
                IMap pMap = inMxDoc.FocusMap;
                modMiscProgs MiscProgs = new modMiscProgs();

                // The folder is made before the delete and the conversion, so that both can open
                // it as a raster workspace.
                string path = Path.Combine(WorkingDirectory.WorkingDir, WorkingDirectory.RasterDataset_Foldername);
                MiscProgs.CreateFolder(path);

                //Delete raster layer and raster dataset if necessary
                DeleteRasterLayerAndDataset(WorkingDirectory.NetworkLayerName, pMap);

                //create channel raster dataset , type of conversion = integer/int
                MiscProgs.ASCII_To_Raster(netful_asc, Path.Combine(path, WorkingDirectory.NetworkLayerName), "INTEGER");
             
                //Add it to the data view			
                if (CheckLayerUnique(WorkingDirectory.NetworkLayerName, pMap))
                {
                    //Rendering the raster layer
                    modRender RasterStyle = new modRender();
                    // One class maps value 0 to the colour triple 0, 255, 255 under the label
                    // "Channel". The layout of each row is defined by RasterUniqueRender.
                    int[,] myClassBreaks = new int[,] { { 0, 255, 255 } }; //initiate the color ramping
                    String[] myClassLabels = new String[] { "Channel" };
                    RasterStyle.RasterUniqueRender(GetRasterLayer(WorkingDirectory.NetworkLayerName, pMap), myClassBreaks, myClassLabels);
                }

                inMxDoc.ActivatedView.Refresh();
                inMxDoc.UpdateContents();
            }
            catch (Exception e)
            {
                MessageBox.Show("Error in create channels: \n" + e.Message, "ESRI AddIn Error");
            }
        }

        /// <summary>
        /// populate new raster and layer of subcatchment
        /// </summary>
        /// <param name="subwta_asc">input subcatchment file</param>
        public void CreateSubcatchments(string subwta_asc, IMxDocument inMxDoc)
        {
            try
            {
                // Nothing here checks that the raster folder exists. It relies on CreateChannel
                // having made it first, or the workspace open in RemoveRasterDataset fails and
                // only shows a message.
                IMap pMap = inMxDoc.FocusMap;
                //delete raster layer and raster dataset if necessary
                DeleteRasterLayerAndDataset(WorkingDirectory.SubcatchmentsLayerName, pMap);
                
                modMiscProgs MiscProgs = new modMiscProgs();
                string path = Path.Combine(WorkingDirectory.WorkingDir, WorkingDirectory.RasterDataset_Foldername);

                //create subcatchment raster dataset , type of conversion = integer/int
                MiscProgs.ASCII_To_Raster(subwta_asc, Path.Combine(path, WorkingDirectory.SubcatchmentsLayerName), "INTEGER");
            }
            catch (Exception e)
            {
                MessageBox.Show("Error in create subcatchments:\n" + e.Message, "ESRI AddIn Error");
            }
        }


        /// <summary>
        /// populate new raster and layer of WEPP result
        /// </summary>
        /// <param name="gridnamefile">input WEPP ASCII files</param>
        public void CreateErosionPattern(string gridnamefile, IMxDocument inMxDoc, bool ForAcceptWatershed)
        {
            try
            {
                IMap pMap = inMxDoc.FocusMap;

                string f_offsite = null;
                string f_onsite = null;
                string s_offsite = null;
                string s_onsite = null;

                string h_offsite = null, h_onsite = null;
                string wt_offsite = null, wt_onsite = null;

                modMiscProgs MiscProgs = new modMiscProgs();

                if (File.Exists(gridnamefile))
                {
                    StreamReader sr = new StreamReader(gridnamefile);

                    if (ForAcceptWatershed)
                    {
                        f_onsite = sr.ReadLine();
                        f_offsite = sr.ReadLine();

                        h_onsite = sr.ReadLine();
                        h_offsite = sr.ReadLine();

                        // In the watershed-accept case the file holds four paths in the order
                        // onsite, offsite, onsite, offsite.
                    }
                    else
                    {
                        // In the other case only two lines are read, and the onsite entries hold
                        // the fixed text "No". A ReadLine past the end of the file returns null,
                        // and the Substring calls below then throw into the catch.
                        f_onsite = "No";
                        f_offsite = sr.ReadLine();

                        h_onsite = "No";
                        h_offsite = sr.ReadLine();
                    }

                    // s_onsite comes from f_offsite and s_offsite from h_offsite. In both branches
                    // these are the second and fourth lines read, so the onsite and offsite names
                    // do not come from the lines called onsite.
                    s_onsite = f_offsite.Substring(f_offsite.LastIndexOf("\\") + 1) + ".tif";
                    s_offsite = h_offsite.Substring(h_offsite.LastIndexOf("\\") + 1) + ".tif";

                    // The folder name is the file name up to its first dot. "abc.tif" gives "abc",
                    // so each result gets its own folder, and a name with an earlier dot is cut
                    // short there.
                    wt_onsite = WorkingDirectory.WorkingDir + "\\" + WorkingDirectory.RasterDataset_Foldername + "\\" + s_onsite.Substring(0, s_onsite.IndexOf("."));
                    wt_offsite = WorkingDirectory.WorkingDir + "\\" + WorkingDirectory.RasterDataset_Foldername + "\\" + s_offsite.Substring(0, s_offsite.IndexOf("."));

                    MiscProgs.CreateFolder(wt_onsite);
                    MiscProgs.CreateFolder(wt_offsite);

                    // The reader is closed only on this path. An exception thrown above leaves the
                    // file open until collection.
                    sr.Close();
                }

                modRender SedimentStyle = new modRender();

                //add it to the data view
                if (File.Exists(WorkingDirectory.WorkingDir + "\\weppfloss.asc"))
                {
                    // If the grid-name file was missing, wt_onsite and s_onsite are still null
                    // here. The path then becomes only "\" plus an empty name, and the layer
                    // lookup fails.
                    String fullpathraster = wt_onsite + "\\" + s_onsite;

                    MiscProgs.ASCII_To_Raster(WorkingDirectory.WorkingDir + "\\weppfloss.asc", fullpathraster, "INTEGER");

                    // Styling applies only when exactly one layer has this name. With duplicates
                    // or none the raster is created but not rendered.
                    if (CheckLayerUnique(s_onsite, pMap))
                    {
                        IRasterLayer rasterlayer;
                        rasterlayer = GetRasterLayer(s_onsite, pMap);

                        SedimentStyle.ErosionRender(rasterlayer, "onsite");
                    }
                }

                if (File.Exists(WorkingDirectory.WorkingDir + "\\wepploss.asc"))
                {
                    String fullpathraster2 = wt_offsite + "\\" + s_offsite;

                    MiscProgs.ASCII_To_Raster(WorkingDirectory.WorkingDir + "\\wepploss.asc", fullpathraster2, "INTEGER");

                    if (CheckLayerUnique(s_offsite, pMap))
                    {
                        IRasterLayer rasterlayer2;
                        rasterlayer2 = GetRasterLayer(s_offsite, pMap);

                        SedimentStyle.ErosionRender(rasterlayer2, "offsite");
                    }
                }

                inMxDoc.ActivatedView.Refresh();
                inMxDoc.UpdateContents();
            }
            catch (Exception e)
            {
                MessageBox.Show("Error in create erosion pattern from WEPP:\n" + e.Message, "ESRI AddIn Error");
            }
        }

        /// <summary>
        /// This procedure finds a RasterLayer by name in the map, removes it from the map
        /// and deletes its raster dataset from the working directory.
        /// </summary>
        /// <param name="LayerName">Layer Name</param>

        public void DeleteRasterLayerAndDataset(string LayerName, IMap inMap)
        {
            string myRasterDataset = null;

            // The layer is removed only when its name is unique. When it is, the dataset name
            // comes from the layer's file path rather than its display name, since the two can
            // differ.
            if (CheckLayerUnique(LayerName, inMap))
            {
                IRasterLayer myRasterLayer = GetRasterLayer(LayerName, inMap);
                myRasterDataset = Path.GetFileName(myRasterLayer.FilePath);
                // The layer is removed from the map and then disconnected, so that its data source
                // can be deleted in the next step.
                inMap.DeleteLayer(myRasterLayer);
                UnlockDataset(myRasterLayer);
            }
            // With no unique layer, deletion falls back to a dataset named like the layer. This is
            // a no-op if no such dataset exists.
            if (myRasterDataset != null)
                RemoveRasterDataset(myRasterDataset);
            else
                RemoveRasterDataset(LayerName);
        }

        /// <summary>
        /// check whether there's a unique layer for the selected layername from the input map.
        /// </summary>
        /// <param name="LayerName"></param>
        /// <param name="inMap"></param>
        /// <returns></returns>
        public Boolean CheckLayerUnique(string LayerName, IMap inMap)
        {
            bool Found = false;
            int i;
            int myCount = 0;

            // Counts every match instead of stopping at the first, because two or more matching
            // layers must return false.
            for (i = 0; i < inMap.LayerCount; i++)
            {
                ILayer layer = inMap.get_Layer(i);
                if (layer.Name == LayerName) myCount += 1;
            }
            if (myCount == 1) Found = true;
            return Found;
        }

        /// <summary>
        /// Retrieve raster layer from the input layer name and input map
        /// </summary>
        /// <param name="LayerName">Layer name</param>
        /// <param name="inMap">input map</param>
        /// <returns>rasterlayer from the input map and layer name, or error if not existed</returns>
        public IRasterLayer GetRasterLayer(string LayerName, IMap inMap)
        {
            IRasterLayer RasterLayer = null;
            try
            {
                int i;
                for (i = 0; i < inMap.LayerCount; i++)
                {
                    ILayer layer = inMap.get_Layer(i);
                    if (layer.Name == LayerName)
                    {
                        // The first layer with a matching name wins. If that layer is not a
                        // raster, the cast yields null and the exception below is thrown, even
                        // when a later raster shares the name.
                        RasterLayer = layer as IRasterLayer;
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                // A failure while looping is only shown to the user. Execution goes on to the null
                // check, which then throws.
                MessageBox.Show("Error in locate " + LayerName + " layer: \n" + e.Message, "ESRI AddIn Error");
            }

            if (RasterLayer == null)
                throw new Exception("The raster layer " + LayerName + " cannot be located in the " + inMap.Name + " map");

            return RasterLayer;
        }

        public void UnlockDataset(IRasterLayer pRL)
        {
            // Disconnecting releases the layer's hold on the dataset files. Layers without
            // IDataLayer2 are left alone.
            IDataLayer2 pDL = pRL as IDataLayer2;
            if (pDL != null)
                pDL.Disconnect();
        }

        /// <summary>
        /// This procedure deletes raster file from specified working directory
        /// </summary>
        /// <param name="DatasetName"></param>
        public void RemoveRasterDataset(string DatasetName)
        {
            try
            {
                //Working directory is needed to remove available file based on layername
                IWorkspaceFactory pWorkspaceFactory = new RasterWorkspaceFactory();
                string workspacepath = Path.Combine(WorkingDirectory.WorkingDir, WorkingDirectory.RasterDataset_Foldername);
                // Always opens the fixed raster folder, so only datasets in that folder can be
                // deleted, whatever path the layer used.
                IRasterWorkspace pRasterWorkspace = (IRasterWorkspace)pWorkspaceFactory.OpenFromFile(workspacepath, 0);
                IWorkspace pWorkspace = pRasterWorkspace as IWorkspace;

                // The existence check avoids an error from OpenRasterDataset on a name that is not
                // there. Any other failure is shown in a message and swallowed.
                if (CheckDatasetExist(DatasetName, pWorkspace))
                {
                    IDataset pDataset = (IDataset)pRasterWorkspace.OpenRasterDataset(DatasetName);
                    pDataset.Delete();
                }
            }
            catch (Exception e)
            {
                MessageBox.Show("Error in deleting " + DatasetName + " raster dataset: \n" + e.Message, "ESRI AddIn Error");
            }
        }

        /// <summary>
        /// This function checks the existence of dataset in workspace 
        /// </summary>
        /// <param name="inDatasetName"></param>
        /// <param name="inWorkspace"></param>
        /// <returns>boolean exist or not</returns>
        public Boolean CheckDatasetExist(string inDatasetName, IWorkspace inWorkspace)
        {
            Boolean Found = false;
            try
            {
                IEnumDataset enumDataset = inWorkspace.get_Datasets(esriDatasetType.esriDTRasterDataset);
                IDataset dataset = enumDataset.Next();
                // Scans the whole list without stopping at a match. Names are compared exactly and
                // are case-sensitive.
                while (dataset != null)
                {
                    if (dataset.Name == inDatasetName) Found = true;
                    dataset = enumDataset.Next();
                }
            }
            catch (Exception e)
            {
                // An enumeration error is reported and then treated as "not found".
                MessageBox.Show("Error in checking the dataset existence:\n" + e.Message, "ESRI AddIn Error");
            }
            return Found;
        }

    }
}
