using System;
using System.Globalization;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.UI.Controls.WinForms;

namespace Bentley.GeoCoordinates
    {
    /// <summary>
    /// The EC schema of the library: the organization (favorites) class, and the property
    /// instances of a coordinate system or an ellipsoid that the property panes show.
    /// </summary>
    public class GCSECObjectModel
        {
        ECSchema    m_schema;
        ECClass     m_organizationClass;
        ECClass     m_coordinateSystemClass;
        ECClass     m_ellipsoidClass;

        /// <summary>Both callers pass false for the two flags, whose meaning the files don't tell; they are kept unused.</summary>
        public GCSECObjectModel (bool flag1, bool flag2)
            {
            m_schema = new ECSchema ("GCSLibrary", 1, 0, "gcs");
            m_organizationClass = new ECClass ("Organization");
            m_organizationClass.Add (new ECProperty ("Root", ECObjects.ECObjects.StringType));
            m_coordinateSystemClass = new ECClass ("CoordinateSystem") { DisplayLabel = GeoCoordinateLocalization.GetLocalizedString ("CoordinateSystem") };
            m_ellipsoidClass = new ECClass ("Ellipsoid") { DisplayLabel = GeoCoordinateLocalization.GetLocalizedString ("Ellipsoid") };
            foreach (string name in new[] { "KeyName", "Description", "Group", "Projection", "Units", "Datum", "Ellipsoid", "EPSG" })
                m_coordinateSystemClass.Add (new ECProperty (name, ECObjects.ECObjects.StringType));
            foreach (string name in new[] { "Name", "Description", "Source", "EquatorialRadius", "PolarRadius", "Eccentricity", "EPSG" })
                m_ellipsoidClass.Add (new ECProperty (name, ECObjects.ECObjects.StringType));
            m_schema.AddClass (m_organizationClass);
            m_schema.AddClass (m_coordinateSystemClass);
            m_schema.AddClass (m_ellipsoidClass);
            }

        public IECClass OrganizationClass { get { return m_organizationClass; } }

        static string Format (double value) { return value.ToString ("0.##########", CultureInfo.InvariantCulture); }

        public ECInstanceList GetCoordinateSystemProperties (BaseGeoCoordinateSystem gcs)
            {
            ECInstanceList list = new ECInstanceList();
            if (null == gcs)
                return list;
            IECInstance instance = m_coordinateSystemClass.CreateInstance();
            instance["KeyName"].StringValue = gcs.Name;
            instance["Description"].StringValue = gcs.Description;
            instance["Group"].StringValue = gcs.Group;
            instance["Projection"].StringValue = gcs.Projection;
            instance["Units"].StringValue = gcs.Units;
            instance["Datum"].StringValue = gcs.DatumName;
            instance["Ellipsoid"].StringValue = gcs.EllipsoidName;
            int epsg = gcs.GetEPSGCode (true);
            instance["EPSG"].StringValue = 0 == epsg ? "" : epsg.ToString (CultureInfo.InvariantCulture);
            list.Add (instance);
            return list;
            }

        public ECInstanceList GetEllipsoidProperties (GeoEllipsoid ellipsoid)
            {
            ECInstanceList list = new ECInstanceList();
            if (null == ellipsoid)
                return list;
            IECInstance instance = m_ellipsoidClass.CreateInstance();
            instance["Name"].StringValue = ellipsoid.Name;
            instance["Description"].StringValue = ellipsoid.Description;
            instance["Source"].StringValue = ellipsoid.Source;
            instance["EquatorialRadius"].StringValue = Format (ellipsoid.EquatorialRadius);
            instance["PolarRadius"].StringValue = Format (ellipsoid.PolarRadius);
            instance["Eccentricity"].StringValue = Format (ellipsoid.Eccentricity);
            instance["EPSG"].StringValue = 0 == ellipsoid.EPSGCode ? "" : ellipsoid.EPSGCode.ToString (CultureInfo.InvariantCulture);
            list.Add (instance);
            return list;
            }
        }

    /// <summary>Shows the properties of a coordinate system.</summary>
    public class GCSPropertyPane : GroupPanel
        {
        GCSECObjectModel            m_model;
        BaseGeoCoordinateSystem     m_gcs;

        public GCSPropertyPane (BaseGeoCoordinateSystem gcs, GCSECObjectModel model, string schemaName)
            {
            m_model = model;
            CoordSys = gcs;
            }

        public BaseGeoCoordinateSystem CoordSys
            {
            get { return m_gcs; }
            set { m_gcs = value; ReloadInstanceLists(); }
            }

        public void ReloadInstanceLists ()
            {
            ECInstanceListSet set = new ECInstanceListSet();
            set.Add (m_model.GetCoordinateSystemProperties (m_gcs));
            SetInstanceListSet (set);
            }
        }

    /// <summary>Shows the properties of an ellipsoid.</summary>
    public class GeoEllipsoidPropertyPane : GroupPanel
        {
        GCSECObjectModel    m_model;
        GeoEllipsoid        m_ellipsoid;

        public GeoEllipsoidPropertyPane (GeoEllipsoid ellipsoid, GCSECObjectModel model, string schemaName)
            {
            m_model = model;
            Ellipsoid = ellipsoid;
            }

        public GeoEllipsoid Ellipsoid
            {
            get { return m_ellipsoid; }
            set
                {
                m_ellipsoid = value;
                ECInstanceListSet set = new ECInstanceListSet();
                set.Add (m_model.GetEllipsoidProperties (value));
                SetInstanceListSet (set);
                }
            }
        }
    }
