// Browser side of the whole-blood bag separation form: messages, date picker, key filters, the footer's
// pickers (component, RBC type, rack) and the Close button. Mono renders the footer's ids with the row's
// ctlNN in them, so the footer's boxes are found by the end of their id.

function ShowError(title, message) {
    $(function () {
        $('#divMsg').text(title + ': ' + message);
        $('#UserMessageDiv').show();
    });
}

function ShowSuccess() {
    ShowError('Success', 'Saved successfully');
}

function Footer(name) {
    return $('[id$=' + name + ']');
}

// Opens a date picker that writes dd/MM/yyyy into the box; a new processed date recomputes the rows' expiry dates.
function NewCal(id, format) {
    Footer(id.split('_').pop()).datepicker({
        dateFormat: 'dd/mm/yy',
        onSelect: function () {
            if (this.id == 'txtProcessedDate') __doPostBack('btnUpdateExpiryDate', '');
        }
    }).datepicker('show');
}

function NumbersOnly(e) {
    var key = e.which || e.keyCode;
    return key < 32 || (key >= 48 && key <= 57);
}

function ValidAlphabet(e) {
    var key = e.which || e.keyCode;
    return key < 32 || key == 32 || /[A-Za-z]/.test(String.fromCharCode(key));
}

function AddDays(date, days) {
    var d = $.datepicker.parseDate('dd/mm/yy', date);
    return $.datepicker.formatDate('dd/mm/yy', new Date(d.getFullYear(), d.getMonth(), d.getDate() + Number(days)));
}

var lookupLists = { txtComponentName: 'component', txtTypeName: 'type', txtComponentRack: 'rack' };

// Lists the entries that begin with the typed text under the box, in divDictionary.
function ShowDictionary(box) {
    var field = box.id.split('_').pop();
    $.getJSON('SeperationLookup.ashx', { list: lookupLists[field], text: box.value }, function (entries) {
        var list = $('#divDictionary');
        if (!list.length) list = $('<div id="divDictionary"></div>').appendTo('body');
        list.empty().data('box', box).css({ position: 'absolute', background: 'white', border: '1px solid gray', cursor: 'pointer',
            left: $(box).offset().left, top: $(box).offset().top + $(box).outerHeight(), 'min-width': $(box).outerWidth() });
        $.each(entries, function (i, entry) {
            $('<div></div>').text(entry.Name).data('entry', entry).appendTo(list);
        });
        list.toggle(entries.length > 0 && document.activeElement == box);
    });
}

// Writes the chosen entry's name into the box and its code (for a component also its expiry) into the hidden fields.
function Choose(box, entry) {
    var field = box.id.split('_').pop();
    $(box).val(entry.Name);
    if (field == 'txtComponentRack') {
        Footer('hidComponentRack').val(entry.Code);
        return;
    }
    Footer(field + 'activeList').val(entry.Name);
    Footer(field + 'hideList').val(entry.Code);
    if (field != 'txtComponentName') return;
    Footer('hidExpiryDayVal').val(entry.Days);
    Footer('txtComponentExpiryDate').val(AddDays($('#txtProcessedDate').val(), entry.Days));
    var rbc = entry.Name.toUpperCase() == 'RBC';
    Footer('txtTypeName').prop('disabled', !rbc).toggleClass('Mandatory', rbc);
    if ($('#hdnBagGenType').val() == 'AUTO') {
        Footer('txtComponentBagNo').val($('#txtWholeBloodBagNo').val() + '-' + entry.Code);
        Footer('txtUnformattedBagNohideList').val($('#txtWholeBloodBagNo').val());
    }
}

$(document).on({
    input: function () { ShowDictionary(this); },
    blur: function () { $('#divDictionary').hide(); }
}, '[id$=txtComponentName], [id$=txtTypeName], [id$=txtComponentRack]');
$(document).on('mousedown', '#divDictionary div', function () {
    Choose($('#divDictionary').data('box'), $(this).data('entry'));
    $('#divDictionary').hide();
});
$(document).on('input', '[id$=txtComponentBloodVolume]', function () {
    Footer('txtBloodPer').val(Math.round(this.value / $('#txtBloodVolume').val() * 10000) / 100);
});
$(document).on('click', '[id$=imgAdd]', function () {
    Footer('txtTypeName').add(Footer('txtComponentBagNo')).add(Footer('txtBloodPer')).add(Footer('txtComponentExpiryDate')).prop('disabled', false);
});
$(document).on('click', '#btnRegClose', function () {
    window.close();
});
// Called by ASP.NET AJAX after each load and partial load: what the server's scripts naming #rptItemSelection_txtTypeName
// would do, with RBC in the footer Type is enabled and mandatory.
function pageLoad() {
    if ($.trim(Footer('txtComponentName').val()).toUpperCase() == 'RBC')
        Footer('txtTypeName').removeAttr('disabled').addClass('Mandatory').attr('placeholder', 'Type').css('color', 'black');
}
$(function () {
    Sys.WebForms.PageRequestManager.getInstance().add_beginRequest(function () {
        $('#UserMessageDiv').hide();
    });
});
