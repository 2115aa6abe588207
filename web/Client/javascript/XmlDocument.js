function XmlDocument() {
	return new DOMParser().parseFromString("<root/>", "text/xml");
}
