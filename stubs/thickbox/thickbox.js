/* Stand-in for the ThickBox jQuery plug-in, which no registry serves: only what the pages call.
   tb_show(caption, url, group) opens a box over the page holding the image at url, or else the
   HTML that url answers (the query's width and height size it; modal=true keeps it open on an
   outside click); tb_remove() closes it; a click on a link of class "thickbox" opens its href. */
function tb_show(caption, url, group) {
	tb_remove();
	var query = {};
	(url.split("?")[1] || "").replace(/&amp;/g, "&").split("&").forEach(function (pair) {
		var kv = pair.split("=");
		query[kv[0]] = decodeURIComponent(kv[1] || "");
	});
	var overlay = jQuery('<div id="TB_overlay"></div>').appendTo(document.body);
	var box = jQuery('<div id="TB_window"><div id="TB_title"></div><div id="TB_content"></div></div>').appendTo(document.body);
	box.find("#TB_title").text(caption || "");
	var content = box.find("#TB_content");
	if (query.width) content.css("width", query.width + "px");
	if (query.height) content.css("height", query.height + "px");
	if (query.modal !== "true") overlay.click(tb_remove);
	if (/\.(jpe?g|png|gif|bmp)$/i.test(url.split("?")[0])) {
		jQuery("<img/>").attr("src", url).click(tb_remove).appendTo(content);
	} else {
		content.load(url.replace(/&amp;/g, "&"));
	}
	return false;
}
function tb_remove() {
	jQuery("#TB_overlay, #TB_window").remove();
	return false;
}
jQuery(document).on("click", "a.thickbox", function () {
	return tb_show(this.title || this.getAttribute("alt") || "", this.href, this.rel || false);
});
