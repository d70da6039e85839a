using System.Windows.Forms;

namespace Bentley.GeoCoordinates
{
/*=================================================================================**//**
* There are a slew of dialog boxes that need to be shown by the user:
* The datum editing boxes, the GCS properties box, the group properties box, and the
* ellipsoid dialog boxes. These dialogs are supported in the DgnGCSSelector library. Also there
* are two dialogs needed when the user is creating their own data: The warning that the
* datum is read-only, and the interface to give a new library to write this data to.
* The "warning" dialog can come from the Bentley MessageBox class, but since the Library
* dialogs aren't present in those two dll's, they must be passed through this class.
* <p>
* A default implementation of this class is passed to the GCSSelectionPanel that returns
* rudimentary empty dialog boxes if you don't care about these features.
* A typical user would override all these methods.
* @bsiclass
+===============+===============+===============+===============+===============+======*/
public class DefaultHostFormProvider : IHostFormProvider2
    {
    public virtual Form         GetEditPropertiesForm ()
        {
        return new Form();
        }

    public virtual Form         GetShowPropertiesForm ()
        {
        return new Form();
        }

    public virtual Form         GetGroupPropertiesForm ()
        {
        return new Form();
        }

    public virtual Form         GetEditDatumsForm ()
        {
        return new Form();
        }


    public virtual Form         GetEditDatumForm ()
        {
        return new Form();
        }


    public virtual Form       GetEditEllipsoidsForm ()
        {
        return new Form();
        }

    public virtual Form       GetEditEllipsoidForm ()
        {
        return new Form();
        }

    /*---------------------------------------------------------------------------------**//**
    * This must be supported for Bentley products to work with the library selection dialog since
    * it may call back and have the nested dialog behavior work correctly.
    +---------------+---------------+---------------+---------------+---------------+------*/
    public virtual DialogResult ShowModal (Form form)
        {
        return form.ShowDialog ();
        }
    }
}//namespace
