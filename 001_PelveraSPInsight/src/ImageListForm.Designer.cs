namespace Pelvera.SPInsight
{
    partial class ImageListForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ImageListForm));
            this.imageList13 = new System.Windows.Forms.ImageList(this.components);
            this.SuspendLayout();
            // 
            // imageList13
            // 
            this.imageList13.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList13.ImageStream")));
            this.imageList13.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList13.Images.SetKeyName(0, "gen");
            this.imageList13.Images.SetKeyName(1, "Farm");
            this.imageList13.Images.SetKeyName(2, "Group");
            this.imageList13.Images.SetKeyName(3, "ITAGNDA.GIF");
            this.imageList13.Images.SetKeyName(4, "ITAGNDA.PNG");
            this.imageList13.Images.SetKeyName(5, "ITAL.PNG");
            this.imageList13.Images.SetKeyName(6, "ITANN.GIF");
            this.imageList13.Images.SetKeyName(7, "itapprequests.png");
            this.imageList13.Images.SetKeyName(8, "ITBLNKPG.GIF");
            this.imageList13.Images.SetKeyName(9, "ITCAT.GIF");
            this.imageList13.Images.SetKeyName(10, "ITCOMMCAT.PNG");
            this.imageList13.Images.SetKeyName(11, "ITCOMMEM.PNG");
            this.imageList13.Images.SetKeyName(12, "ITCOMMNT.GIF");
            this.imageList13.Images.SetKeyName(13, "ITCONTCT.GIF");
            this.imageList13.Images.SetKeyName(14, "ITDATASH.GIF");
            this.imageList13.Images.SetKeyName(15, "ITDATASH.PNG");
            this.imageList13.Images.SetKeyName(16, "itdcl.gif");
            this.imageList13.Images.SetKeyName(17, "itdcl.png");
            this.imageList13.Images.SetKeyName(18, "ITDECIS.GIF");
            this.imageList13.Images.SetKeyName(19, "ITDECIS.PNG");
            this.imageList13.Images.SetKeyName(20, "ITDISC.GIF");
            this.imageList13.Images.SetKeyName(21, "ITDL.GIF");
            this.imageList13.Images.SetKeyName(22, "ITDLP.GIF");
            this.imageList13.Images.SetKeyName(23, "ITDLSM.GIF");
            this.imageList13.Images.SetKeyName(24, "ITEBL.PNG");
            this.imageList13.Images.SetKeyName(25, "ITEMOPEN.GIF");
            this.imageList13.Images.SetKeyName(26, "ITEVENT.GIF");
            this.imageList13.Images.SetKeyName(27, "ITFL.GIF");
            this.imageList13.Images.SetKeyName(28, "ITFL.PNG");
            this.imageList13.Images.SetKeyName(29, "ITGANTT.PNG");
            this.imageList13.Images.SetKeyName(30, "itgbcall.gif");
            this.imageList13.Images.SetKeyName(31, "itgbcirc.gif");
            this.imageList13.Images.SetKeyName(32, "itgbcirc.png");
            this.imageList13.Images.SetKeyName(33, "itgbfaci.gif");
            this.imageList13.Images.SetKeyName(34, "itgbhol.gif");
            this.imageList13.Images.SetKeyName(35, "itgbime.gif");
            this.imageList13.Images.SetKeyName(36, "itgbtmcd.gif");
            this.imageList13.Images.SetKeyName(37, "itgbwher.gif");
            this.imageList13.Images.SetKeyName(38, "itgbwnew.gif");
            this.imageList13.Images.SetKeyName(39, "ITIL.GIF");
            this.imageList13.Images.SetKeyName(40, "ITIL.PNG");
            this.imageList13.Images.SetKeyName(41, "ITIME.PNG");
            this.imageList13.Images.SetKeyName(42, "ITISS.PNG");
            this.imageList13.Images.SetKeyName(43, "ITISSL.GIF");
            this.imageList13.Images.SetKeyName(44, "ITISSUE.GIF");
            this.imageList13.Images.SetKeyName(45, "ITISSUE.PNG");
            this.imageList13.Images.SetKeyName(46, "ITLINK.GIF");
            this.imageList13.Images.SetKeyName(47, "itmldl.gif");
            this.imageList13.Images.SetKeyName(48, "itmltl.gif");
            this.imageList13.Images.SetKeyName(49, "ITOBJECT.GIF");
            this.imageList13.Images.SetKeyName(50, "ITOBJECT.PNG");
            this.imageList13.Images.SetKeyName(51, "itpcicn.png");
            this.imageList13.Images.SetKeyName(52, "itportlst.gif");
            this.imageList13.Images.SetKeyName(53, "ITPOSTS.GIF");
            this.imageList13.Images.SetKeyName(54, "itrl.png");
            this.imageList13.Images.SetKeyName(55, "ITS16.GIF");
            this.imageList13.Images.SetKeyName(56, "ITSL.GIF");
            this.imageList13.Images.SetKeyName(57, "itslidelibrary.PNG");
            this.imageList13.Images.SetKeyName(58, "ITSMRTPG.GIF");
            this.imageList13.Images.SetKeyName(59, "ITSURVEY.GIF");
            this.imageList13.Images.SetKeyName(60, "ITSURVEY.PNG");
            this.imageList13.Images.SetKeyName(61, "ITTASK.GIF");
            this.imageList13.Images.SetKeyName(62, "ITTHGBRG.GIF");
            this.imageList13.Images.SetKeyName(63, "ITTHGBRG.PNG");
            this.imageList13.Images.SetKeyName(64, "ITTXTBOX.GIF");
            this.imageList13.Images.SetKeyName(65, "ITUSER.GIF");
            this.imageList13.Images.SetKeyName(66, "ITWFH.PNG");
            this.imageList13.Images.SetKeyName(67, "server");
            this.imageList13.Images.SetKeyName(68, "Solution");
            this.imageList13.Images.SetKeyName(69, "View");
            this.imageList13.Images.SetKeyName(70, "WebApplication");
            this.imageList13.Images.SetKeyName(71, "servers.png");
            this.imageList13.Images.SetKeyName(72, "services.gif");
            this.imageList13.Images.SetKeyName(73, "globe.png");
            this.imageList13.Images.SetKeyName(74, "Solution.png");
            this.imageList13.Images.SetKeyName(75, "SolutionActivated.png");
            this.imageList13.Images.SetKeyName(76, "SolutionDeactivated.png");
            this.imageList13.Images.SetKeyName(77, "services");
            this.imageList13.Images.SetKeyName(78, "database");
            this.imageList13.Images.SetKeyName(79, "SiteCollections");
            this.imageList13.Images.SetKeyName(80, "Fields");
            this.imageList13.Images.SetKeyName(81, "ContentTypes");
            this.imageList13.Images.SetKeyName(82, "USERS.GIF");
            this.imageList13.Images.SetKeyName(83, "gen10");
            this.imageList13.Images.SetKeyName(84, "ITAGNDA.GIF10");
            this.imageList13.Images.SetKeyName(85, "ITAGNDA.PNG10");
            this.imageList13.Images.SetKeyName(86, "ITAL.PNG10");
            this.imageList13.Images.SetKeyName(87, "ITANN.GIF10");
            this.imageList13.Images.SetKeyName(88, "ITANN.PNG10");
            this.imageList13.Images.SetKeyName(89, "ITBLNKPG.GIF10");
            this.imageList13.Images.SetKeyName(90, "ITCAT.GIF10");
            this.imageList13.Images.SetKeyName(91, "ITCOMMNT.GIF10");
            this.imageList13.Images.SetKeyName(92, "ITCONTCT.GIF10");
            this.imageList13.Images.SetKeyName(93, "ITCONTCT.PNG10");
            this.imageList13.Images.SetKeyName(94, "ITDATASH.GIF10");
            this.imageList13.Images.SetKeyName(95, "ITDATASH.PNG10");
            this.imageList13.Images.SetKeyName(96, "itdcl.gif10");
            this.imageList13.Images.SetKeyName(97, "itdcl.png10");
            this.imageList13.Images.SetKeyName(98, "ITDECIS.GIF10");
            this.imageList13.Images.SetKeyName(99, "ITDECIS.PNG10");
            this.imageList13.Images.SetKeyName(100, "ITDISC.GIF10");
            this.imageList13.Images.SetKeyName(101, "ITDISC.PNG10");
            this.imageList13.Images.SetKeyName(102, "ITDL.GIF10");
            this.imageList13.Images.SetKeyName(103, "ITDL.PNG10");
            this.imageList13.Images.SetKeyName(104, "ITDLP.GIF10");
            this.imageList13.Images.SetKeyName(105, "ITDLSM.GIF10");
            this.imageList13.Images.SetKeyName(106, "ITEBL.PNG10");
            this.imageList13.Images.SetKeyName(107, "ITEMOPEN.GIF10");
            this.imageList13.Images.SetKeyName(108, "itempickerdialog.gif10");
            this.imageList13.Images.SetKeyName(109, "ITEVENT.GIF10");
            this.imageList13.Images.SetKeyName(110, "ITEVENT.PNG10");
            this.imageList13.Images.SetKeyName(111, "ITFL.GIF10");
            this.imageList13.Images.SetKeyName(112, "ITFL.PNG10");
            this.imageList13.Images.SetKeyName(113, "ITGANTT.PNG10");
            this.imageList13.Images.SetKeyName(114, "itgbcall.gif10");
            this.imageList13.Images.SetKeyName(115, "itgbcirc.gif10");
            this.imageList13.Images.SetKeyName(116, "itgbcirc.png10");
            this.imageList13.Images.SetKeyName(117, "itgbfaci.gif10");
            this.imageList13.Images.SetKeyName(118, "itgbhol.gif10");
            this.imageList13.Images.SetKeyName(119, "itgbime.gif10");
            this.imageList13.Images.SetKeyName(120, "itgbtmcd.gif10");
            this.imageList13.Images.SetKeyName(121, "itgbwher.gif10");
            this.imageList13.Images.SetKeyName(122, "itgbwnew.gif10");
            this.imageList13.Images.SetKeyName(123, "ITGEN.GIF10");
            this.imageList13.Images.SetKeyName(124, "ITGEN.PNG10");
            this.imageList13.Images.SetKeyName(125, "ITIL.GIF10");
            this.imageList13.Images.SetKeyName(126, "ITIL.PNG10");
            this.imageList13.Images.SetKeyName(127, "ITIME.PNG10");
            this.imageList13.Images.SetKeyName(128, "ITISSL.GIF10");
            this.imageList13.Images.SetKeyName(129, "ITISSUE.GIF10");
            this.imageList13.Images.SetKeyName(130, "ITISSUE.PNG10");
            this.imageList13.Images.SetKeyName(131, "ITLINK.GIF10");
            this.imageList13.Images.SetKeyName(132, "ITLINK.PNG10");
            this.imageList13.Images.SetKeyName(133, "itmldl.gif10");
            this.imageList13.Images.SetKeyName(134, "itmltl.gif10");
            this.imageList13.Images.SetKeyName(135, "ITOBJECT.GIF10");
            this.imageList13.Images.SetKeyName(136, "ITOBJECT.PNG10");
            this.imageList13.Images.SetKeyName(137, "itportlst.gif10");
            this.imageList13.Images.SetKeyName(138, "ITPOSTS.GIF10");
            this.imageList13.Images.SetKeyName(139, "itrl.png10");
            this.imageList13.Images.SetKeyName(140, "ITS16.GIF10");
            this.imageList13.Images.SetKeyName(141, "ITSL.GIF10");
            this.imageList13.Images.SetKeyName(142, "itslidelibrary.PNG10");
            this.imageList13.Images.SetKeyName(143, "ITSMRTPG.GIF10");
            this.imageList13.Images.SetKeyName(144, "ITSURVEY.GIF10");
            this.imageList13.Images.SetKeyName(145, "ITSURVEY.PNG10");
            this.imageList13.Images.SetKeyName(146, "ITTASK.GIF10");
            this.imageList13.Images.SetKeyName(147, "ITTASK.PNG10");
            this.imageList13.Images.SetKeyName(148, "ITTHGBRG.GIF10");
            this.imageList13.Images.SetKeyName(149, "ITTHGBRG.PNG10");
            this.imageList13.Images.SetKeyName(150, "ITTXTBOX.GIF10");
            this.imageList13.Images.SetKeyName(151, "ITUSER.GIF10");
            this.imageList13.Images.SetKeyName(152, "ITWFH.PNG10");
            this.imageList13.Images.SetKeyName(153, "ITWP.PNG10");
            this.imageList13.Images.SetKeyName(154, "site10");
            this.imageList13.Images.SetKeyName(155, "WebPart");
            this.imageList13.Images.SetKeyName(156, "Webtemplate");
            this.imageList13.Images.SetKeyName(157, "Webtemplates");
            this.imageList13.Images.SetKeyName(158, "sites");
            this.imageList13.Images.SetKeyName(159, "reports.png");
            this.imageList13.Images.SetKeyName(160, "reports-icon");
            this.imageList13.Images.SetKeyName(161, "Farms.png");
            this.imageList13.Images.SetKeyName(162, "USERS.GIF");
            this.imageList13.Images.SetKeyName(163, "workflow.png");
            this.imageList13.Images.SetKeyName(164, "ITANN.PNG");
            this.imageList13.Images.SetKeyName(165, "ITEVENT.PNG");
            this.imageList13.Images.SetKeyName(166, "ITGEN.PNG");
            this.imageList13.Images.SetKeyName(167, "ITCONTCT.PNG");
            this.imageList13.Images.SetKeyName(168, "ITTASK.PNG");
            this.imageList13.Images.SetKeyName(169, "ITDL.PNG");
            this.imageList13.Images.SetKeyName(170, "ITWP.PNG");
            this.imageList13.Images.SetKeyName(171, "ITGEN.GIF");
            this.imageList13.Images.SetKeyName(172, "ITDISC.PNG");
            this.imageList13.Images.SetKeyName(173, "ITLINK.PNG");
            this.imageList13.Images.SetKeyName(174, "ContentDB");
            this.imageList13.Images.SetKeyName(175, "Field");
            this.imageList13.Images.SetKeyName(176, "ICXDDOC.GIF");
            this.imageList13.Images.SetKeyName(177, "WebParts");
            this.imageList13.Images.SetKeyName(178, "Sitecollection");
            this.imageList13.Images.SetKeyName(179, "Feature.png");
            this.imageList13.Images.SetKeyName(180, "ichtm.gif");
            this.imageList13.Images.SetKeyName(181, "icpdf.png");
            this.imageList13.Images.SetKeyName(182, "ictxt.gif");
            this.imageList13.Images.SetKeyName(183, "icxlsx.png");
            this.imageList13.Images.SetKeyName(184, "items.gif");
            this.imageList13.Images.SetKeyName(185, "view.png");
            this.imageList13.Images.SetKeyName(186, "site");
            this.imageList13.Images.SetKeyName(187, "form");
            this.imageList13.Images.SetKeyName(188, "CustomAction");
            this.imageList13.Images.SetKeyName(189, "permission.png");
            this.imageList13.Images.SetKeyName(190, "ContentType");
            this.imageList13.Images.SetKeyName(191, "sitepermission");
            this.imageList13.Images.SetKeyName(192, "groups");
            this.imageList13.Images.SetKeyName(193, "sitepages");
            this.imageList13.Images.SetKeyName(194, "site");
            this.imageList13.Images.SetKeyName(195, "folder.gif");
            this.imageList13.Images.SetKeyName(196, "icdoc.png");
            this.imageList13.Images.SetKeyName(197, "iceml.gif");
            this.imageList13.Images.SetKeyName(198, "icpng.gif");
            this.imageList13.Images.SetKeyName(199, "icxml.gif");
            this.imageList13.Images.SetKeyName(200, "iczip.gif");
            this.imageList13.Images.SetKeyName(201, "iccss.gif");
            this.imageList13.Images.SetKeyName(202, "icjpg.gif");
            this.imageList13.Images.SetKeyName(203, "icxsl.gif");
            // 
            // ImageListForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(284, 261);
            this.Name = "ImageListForm";
            this.Text = "ImageListForm";
            this.ResumeLayout(false);
        }

        public System.Windows.Forms.ImageList imageList13;
    }
}
