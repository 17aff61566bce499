/// <summary>
/// Streams an image as a JPEG scaled so its longer side is at most rule pixels, or a fallback GIF
/// when no image can be served. Page_Load reads rule, clears the response, picks sendError when src
/// is empty and sendFile otherwise, then flushes and ends the response. sendFile itself falls back
/// to sendError when the mapped file does not exist. Both methods write bytes straight to
/// Response.OutputStream after setting the content type.
/// </summary>
public class img : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState {
    
    private object designerPlaceholderDeclaration;
    
    private int rule;
    
    public img() {
        this.Load += new System.EventHandler(this.Page_Load);
        this.Init += new System.EventHandler(this.Page_Init);
        // Default edge length in pixels; Page_Load overwrites it only when the request carries a
        // numeric rule value.
        this.rule = 100;
    }
    
    protected new global::System.Web.Profile.DefaultProfile Profile {
        get {
            return ((global::System.Web.Profile.DefaultProfile)(this.Context.Profile));
        }
    }
    
    protected new global::ASP.global_asax ApplicationInstance {
        get {
            return ((global::ASP.global_asax)(this.Context.ApplicationInstance));
        }
    }
    
    [global::System.Diagnostics.DebuggerStepThroughAttribute()]
    private void InitializeComponent() {
    }
    
    private void Page_Init(object sender, System.EventArgs e) {
        this.InitializeComponent();
    }
    
    private void Page_Load(object sender, System.EventArgs e) {
        if (Microsoft.VisualBasic.CompilerServices.Versioned.IsNumeric(Request["rule"])) {
            this.rule = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(Request["rule"]);
        }
        // Clears anything already buffered, so the body holds only the image bytes.
        Response.Clear();
        if (string.IsNullOrEmpty(Request["src"])) {
            this.sendError();
        }
        else {
            this.sendFile();
        }
        Response.Flush();
        // Ending here stops further page processing, so no markup is appended after the image.
        Response.End();
    }
    
    public void sendError() {
        System.Drawing.Bitmap bitmap;
        bitmap = new System.Drawing.Bitmap(Server.MapPath("images/nopict.gif"));
        Response.ContentType = "image/gif";
        bitmap.Save(Response.OutputStream, System.Drawing.Imaging.ImageFormat.Gif);
        bitmap.Dispose();
    }

    public void sendFile() {
        System.IO.FileInfo fileinfo = new System.IO.FileInfo(Server.MapPath(Request["src"]));
        System.Drawing.Image image;
        int width;
        int height;
        System.Drawing.Imaging.EncoderParameters encParams;
        System.Drawing.Imaging.ImageCodecInfo jpegEncoder;
        if ((fileinfo.Exists == false)) {
            this.sendError();
        }
        else {
            image = System.Drawing.Image.FromFile(Server.MapPath(Request["src"]));
            // Landscape images fix the width at rule; square and portrait ones fix the height.
            // Example: 400x300 with rule 100 gives height Int(100/400*300+0.5) = Int(75.5) = 75.
            // Adding 0.5 before Int rounds halves upward.
            if ((image.Width > image.Height)) {
                width = this.rule;
                height = ((int)(System.Math.Round(Microsoft.VisualBasic.Conversion.Int((((width / ((double)(image.Width))) 
                                * image.Height) + 0.5)))));
            }
            else {
                height = this.rule;
                width = ((int)(System.Math.Round(Microsoft.VisualBasic.Conversion.Int((((height / ((double)(image.Height))) 
                                * image.Width) + 0.5)))));
            }
            Response.ContentType = "image/jpeg";
            System.Drawing.Imaging.ImageCodecInfo[] codecs;
            codecs = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders();
            // The first encoder is kept if none reports image/jpeg; otherwise the loop leaves the
            // last match.
            jpegEncoder = codecs[0];
            foreach (System.Drawing.Imaging.ImageCodecInfo codec in codecs) {
                if (codec.MimeType == "image/jpeg") {
                    jpegEncoder = codec;
                }
            }
            encParams = new System.Drawing.Imaging.EncoderParameters();
            // Quality 98 applies to both save paths below.
            encParams.Param[0] = new System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 98L);
            // An image already within rule on both sides is re-encoded at its own size, and the
            // computed width and height go unused.
            if (((image.Width <= this.rule) 
                        && (image.Height <= this.rule))) {
                image.Save(Response.OutputStream, jpegEncoder, encParams);
            }
            else {
                System.Drawing.Image small = image.GetThumbnailImage(width, height, null, System.IntPtr.Zero);
                System.Drawing.Bitmap thumbnail = new System.Drawing.Bitmap(small);
                thumbnail.Save(Response.OutputStream, jpegEncoder, encParams);
                thumbnail.Dispose();
                small.Dispose();
            }
            image.Dispose();
        }
    }
}
