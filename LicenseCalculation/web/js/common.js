// Script the pages share: "{0} of {1}".format(a, b), and a modal message dialog.
String.prototype.format = function () {
    var args = arguments;
    return this.replace(/\{(\d+)\}/g, function (m, i) { return typeof args[i] != 'undefined' ? args[i] : m; });
};

// Shows message in a modal dialog with an OK button; isError colours it as an error.
function akDialogShow(message, isError) {
    var $overlay = $('<div/>').addClass('ak_dialog').css({ position: 'fixed', left: 0, top: 0, right: 0, bottom: 0, background: 'rgba(0,0,0,0.3)' }).appendTo('body');
    var $box = $('<div/>').css({ margin: '20% auto', width: '300px', padding: '16px', background: isError ? '#fdd' : '#fff', border: '1px solid #888' }).appendTo($overlay);
    $('<p/>').addClass('ak_dialog_message').text(message).appendTo($box);
    $('<button type="button"/>').text('OK').click(function () { $overlay.remove(); }).appendTo($box);
}
