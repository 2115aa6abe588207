/*
 * Lists the image files of one directory as a document produced by one of two embedded XSLT views,
 * chosen by the view mode given at construction.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using Aras.Net;

namespace Aras.Client.Core.ImageBrowser
{
    internal class DirectoryFilesViewer : ImageBrowserViewer
    {
        private readonly ViewMode pViewMode;
        private readonly string pDirUrl;

        public DirectoryFilesViewer(string path, ViewMode viewMode)
            : base(path)
        {
            pViewMode = viewMode;
            // queryPath comes from the base constructor, already replaced by "images" for empty or
            // ".." paths. The stylesheets receive this value as baseUrl, for example
            // "../../images".
            pDirUrl = String.Format(CultureInfo.InvariantCulture, @"../../{0}", queryPath);
        }

        protected override XmlDocument GetDataSource()
        {
            var data = WindowsAuthenticationHelper.CreateXmlDocument();
            data.LoadXml("<directory/>");
            Utils.ReadDirectoryFiles(queryDirInfo, data.DocumentElement);
            return data;
        }

        public override XmlDocument GetView()
        {
            var arguments = new Dictionary<string, string>();
            arguments.Add("baseUrl", pDirUrl);

            // Only Details and Icons are handled; any other mode throws InvalidOperationException
            // before the directory is read.
            switch (pViewMode)
            {
                case ViewMode.Details:
                    return TransformData(GetDataSource(), "ImageBrowser.DetailsFilesView.xslt", arguments);
                case ViewMode.Icons:
                    return TransformData(GetDataSource(), "ImageBrowser.IconsFilesView.xslt", arguments);
                default:
                    throw new InvalidOperationException(String.Format(CultureInfo.CurrentCulture, "ViewMode.{0} not supported", pViewMode));
            }
        }
    }
}
