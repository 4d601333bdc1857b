Partial Public Class xmlTOpdf
	
	
	
 
    ''' <summary>
    ''' Places a JPEG at the current position and moves current_y down. With DRAW false, it only
    ''' moves current_y.
    ''' </summary>
    Private Sub create_image (ByRef Node as object, ByRef Params as Dictionary(Of object,object), byref DRAW as boolean )

        dim a as new Dictionary (Of object,object)   
                  
        
        ' A missing or non-numeric scale means 1.
        if not isNumeric (Node.getAttribute("scale")) then
            a("scale")=1
        else
            a("scale")=node.getAttribute("scale")
        end if
        
         if IsNull(Node.getAttribute("source")) then
            a("source")=""
        else
            a("source")=node.getAttribute("source")
        end if
        a("width")=0
        a("height")=0
     
        
       select case UCase(Node.getAttribute("align"))
        
            case "RIGHT"               
                a("current_x")=Params("current_x")+Params("pagewidth")-Params("pagemargin")-a("width")
                
            case "CENTER"              
                a("current_x")=Params("current_x")+(Params("pagewidth")/2)-(a("width")/2)
               
            case Else              
                a("current_x")=Params("current_x")+Params("pagemargin")
                
        end select

        ' si height > niz quitter
        if CLng(a("height")) > PDFPARAMS("pageheight")-7*PDFPARAMS("pagemargin") then exit sub

         ' si draw=False on avance ptr sans ecrire
        if draw=False then
            Params("current_y")=Params("current_y")-a("height")
            exit sub
        end if
    
       
      
        a("current_y")=Params("current_y")-a("height")
        
        a("image")= PDFLIB.open_image_file ("jpeg",  a("source"), "", 0)
        ' The width is the image width times the scale, so a 200-unit image at scale 0.5 is 100
        ' wide.
        a("width")=PDFLIB.get_value("imagewidth", a("image"))*a("scale")
        a("height")=PDFLIB.get_value("imageheight", a("image"))*a("scale")
        
        ' RIGHT moves the image left by its full width and CENTER by half of it.
        select case UCase(Node.getAttribute("align"))
        
            case "RIGHT"
               
                a("current_x")=a("current_x")-a("width")
                
            case "CENTER"
               
                a("current_x")=a("current_x")-(a("width")/2)
                
        end select
     
        ' The PDF origin is at the bottom left, so the image's lower edge sits one unit below
        ' current_y minus the height.
        PDFLIB.place_image  (a("image"), a("current_x"), a("current_y")-a("height")-1, a("scale"))       
        PDFLIB.close_image (a("image"))
   
        
         ' The next item starts at that lower edge.
         params("current_y")=a("current_y")-a("height")-1
         params("current_x")=params("current_x")
     
    End sub
   
      
    Private Sub create_line (byRef Node as object ,ByRef Params as Dictionary(Of object,object), byref DRAW as boolean)
        
        dim a as new Dictionary (Of object,object)       
 
        ' récup données 
           
        if not IsNumeric (Node.getAttribute("height")) then
            a("height")=1
        else
            a("height")=node.getAttribute("height")
        end if
         
        ' pwidth is a percentage of the width inside the margins. For example, page 600 with
        ' margin 50 and pwidth 40 gives 200.
        if not IsNumeric (Node.getAttribute("pwidth")) then
            a("width")=Params("pagewidth")-(Params("pagemargin")*2)
        else
            a("width")=CInt((Params("pagewidth")-(Params("pagemargin")*2))*Node.getAttribute("pwidth")/100)
        end if
        
         ' A missing colour component is 0.
         if not IsNumeric (Node.getAttribute("r")) then
            a("r")=0
        else
            a("r")=node.getAttribute("r")
        end if
          if not IsNumeric (Node.getAttribute("g")) then
            a("g")=0
        else
            a("g")=node.getAttribute("g")
        end if
          if not IsNumeric (Node.getAttribute("b")) then
            a("b")=0
        else
            a("b")=node.getAttribute("b")
        end if
        
        select case UCase(Node.getAttribute("align"))
        
            case "RIGHT"
               
                a("current_x")=Params("current_x")+Params("pagewidth")-Params("pagemargin")-a("width")
                
            case "CENTER"
               
                a("current_x")=Params("current_x")+(Params("pagewidth")/2)-(a("width")/2)
                
             case Else
               
                a("current_x")=Params("current_x")+Params("pagemargin")
                
        end select
        ' si height > niz quitter
        if CLng(a("height")) > PDFPARAMS("pageheight")-7*PDFPARAMS("pagemargin") then exit sub

         ' si draw=False on avance ptr sans ecrire
        if draw=False then
            Params("current_y")=Params("current_y")-a("height")
            exit sub
        end if  	
        
        a("current_y")=Params("current_y")-a("height")
        PDFLIB.setcolor ("fill", "rgb",a("r"),a("g"),a("b"), 0)
        ' rect takes the lower-left corner and fills with the colour just set.
        PDFLIB.rect(a("current_x"),a("current_y"),a("width"),a("height"))
        PDFLIB.fill

        ' Leaves a gap the height of the rule below it.
        params("current_y")=a("current_y")-a("height")
        params("current_x")=params("current_x")
             
    end Sub
        
End Class
