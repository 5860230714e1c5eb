// Config editor: each changed value is sent to the program as /config?command=update&element=..&value=..
// and its row shows the answer; the search box finds a setting by name.
$(function () {
    $('form').submit(function () { return false; });
    $('input[name], select[name]').change(function () {
        var row = $(this).closest('tr');
        $.get('/config?command=update&element=' + encodeURIComponent(this.name) + '&value=' + encodeURIComponent($(this).val()), function (xml) {
            var ok = $(xml).find('success').text() == 'true';
            row.toggleClass('saved', ok).toggleClass('refused', !ok).attr('title', $(xml).find(ok ? 'answer' : 'message').text());
        }, 'xml');
    });
    $('#search-box').autocomplete({
        source: $('label').map(function () { return $(this).text(); }).get(),
        appendTo: '#suggesstion-box',
        select: function (e, ui) { $('[name="' + ui.item.value + '"]').focus(); }
    });
});
